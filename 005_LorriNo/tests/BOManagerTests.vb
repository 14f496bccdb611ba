' Business objects taken through a manager that releases them.
Public Class BOManagerTests
    ''' <summary>
    ''' The OTHER company gets table T with one row, 2; reconnecting afterwards switches SBOTools to
    ''' a fresh default company that lacks T, while c stays on OTHER.
    ''' </summary>
    <Fact> Sub BusinessObjectManager_GivesObjectsOfItsCompany()
        Dim other = TestCompany.Connect("OTHER")
        TestCompany.Exec("CREATE TABLE T (N INTEGER)", "INSERT INTO T VALUES (2)")
        Dim c As New SAPbobsCOM.Company With {.Server = other, .CompanyDB = "OTHER"}
        TestCompany.Connect()
        Assert.Equal(0, c.Connect())
        Using bom As New SBOTools.DI.BusinessObjectManager(c), own As New SBOTools.DI.BusinessObjectManager()
            Dim rs As SAPbobsCOM.Recordset = bom.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery("SELECT N FROM T")
            Assert.Equal(2, rs.Fields.Item(0).Value)
            Dim rs2 As SAPbobsCOM.Recordset = own.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The manager built without a company gives objects of the default connection, where T
            ' was never created, so the query throws.
            Assert.ThrowsAny(Of Exception)(Sub() rs2.DoQuery("SELECT N FROM T"))
            ' Disposed here and again at End Using, so a second Dispose must not throw.
            bom.Dispose()
        End Using
    End Sub
End Class
