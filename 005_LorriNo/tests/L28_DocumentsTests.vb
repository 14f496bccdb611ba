Imports SAPbobsCOM
' L28: documents saved with corrections.
Public Class DocumentsTests
    ''' <summary>A quotation of one line per item, quantity 1 at 10.</summary>
    Private Shared Function Quote(ParamArray items() As String) As Documents
        Dim d As Documents = SBOTools.SBOcomp.GetBusinessObject(BoObjectTypes.oQuotations)
        d.CardCode = "C1"
        For i = 0 To items.Length - 1
            If i > 0 Then d.Lines.Add()
            d.Lines.ItemCode = items(i) : d.Lines.Quantity = 1 : d.Lines.UnitPrice = 10
        Next
        Return d
    End Function

    Private Shared Sub CreateTables()
        TestCompany.Connect()
        TestCompany.Exec("CREATE TABLE OQUT (DocEntry INTEGER, CardCode TEXT, Address TEXT, Address2 TEXT)", "CREATE TABLE QUT1 (DocEntry INTEGER, ItemCode TEXT, Quantity FLOAT, UnitPrice FLOAT)")
    End Sub

    ' The trigger plays the server putting its own price on the first line it stores.
    <Fact> Sub Add_PutsBackThePricesTheServerChanged()
        CreateTables()
        TestCompany.Exec("CREATE TABLE F (N INTEGER)", "CREATE TRIGGER PriceList AFTER INSERT ON QUT1 WHEN NOT EXISTS (SELECT 1 FROM F) BEGIN UPDATE QUT1 SET UnitPrice = 1 WHERE rowid = NEW.rowid; INSERT INTO F VALUES (1); END")
        Dim d = Quote("A", "B")
        Assert.Equal(0, SBOTools.DI.Documents.Add(d))
        Assert.False(SBOTools.SBOcomp.InTransaction)
        Assert.Equal("10", SBOTools.GetSelect("SELECT UnitPrice FROM QUT1 WHERE ItemCode = 'A'"))
        d.GetByKey(1) : d.Lines.SetCurrentLine(1) : d.Lines.UnitPrice = 12
        SBOTools.SBOcomp.StartTransaction()
        Assert.Equal(0, SBOTools.DI.Documents.Update(d))
        SBOTools.SBOcomp.EndTransaction(BoWfTransOpt.wf_Commit)
        Assert.Equal("12", SBOTools.GetSelect("SELECT UnitPrice FROM QUT1 WHERE ItemCode = 'B'"))
        Assert.Equal(-1, SBOTools.DI.Documents.Update(Quote("X")))
        SBOTools.SBOcomp.EndTransaction(BoWfTransOpt.wf_RollBack)
    End Sub

    <Fact> Sub CorrigeDocFromSource_KeepsTheSourceLinesAndSpecialLines()
        TestCompany.Connect()
        Dim s = Quote("A", "B"), d = Quote("X", "A", "B", "C")
        s.Lines.Quantity = 3
        s.SpecialLines.AfterLineNumber = 0 : s.SpecialLines.Add() : s.SpecialLines.AfterLineNumber = 1
        d.SpecialLines.AfterLineNumber = 5 : d.SpecialLines.Add() : d.SpecialLines.AfterLineNumber = 5
        Assert.True(SBOTools.DI.Documents.CorrigeDocFromSource(s, d))
        Assert.Equal({"A1", "B3"}, Enumerable.Range(0, d.Lines.Count).Select(Function(i)
                                                                                 d.Lines.SetCurrentLine(i)
                                                                                 Return d.Lines.ItemCode & d.Lines.Quantity
                                                                             End Function))
        Assert.Equal({0, 1}, Enumerable.Range(0, 2).Select(Function(i)
                                                               d.SpecialLines.SetCurrentLine(i)
                                                               Return d.SpecialLines.AfterLineNumber
                                                           End Function))
        Assert.False(SBOTools.DI.Documents.CorrigeDocFromSource(s, d))
    End Sub

    <Fact> Sub Documents_LinesAddressesAndTableNames()
        CreateTables()
        Dim d = Quote("A", "B", "C")
        SBOTools.DI.Documents.RemoveFisrtLines(d, 2)
        Assert.Equal("C", d.Lines.ItemCode)
        SBOTools.DI.Documents.ClearLines(d)
        Assert.Equal(1, d.Lines.Count)
        Assert.Equal("", d.Lines.ItemCode)
        Dim b = Quote("A"), t = Quote("A")
        b.Address = "1 rue A" : b.Address2 = "2 rue B" : b.AddressExtension.ShipToCity = "Paris"
        t.Add() : t.GetByKey(1)
        Assert.Equal(0, SBOTools.DI.Documents.UpdateAdressesfromBaseDocument(b, t))
        Assert.Equal("1 rue A", SBOTools.GetSelect("SELECT Address FROM OQUT"))
        Assert.Equal("", t.Address2)
        Assert.Equal("Paris", t.AddressExtension.ShipToCity)
        Dim n = Quote("A")
        n.Address = "1 rue A"
        Assert.Equal(0, SBOTools.DI.Documents.UpdateAdressesfromBaseDocument(b, n, True, False))
        Assert.Equal(-1, SBOTools.DI.Documents.UpdateAdressesfromBaseDocument(b, n))
        Assert.Equal("RDR", SBOTools.DI.Documents.ObjectTypeToTableName(BoObjectTypes.oOrders))
        Assert.Equal(BoObjectTypes.oInvoices, SBOTools.DI.Documents.TableNameToObjType("INV"))
        Assert.Equal(-1, CInt(SBOTools.DI.Documents.TableNameToObjType("XYZ")))
        Assert.Throws(Of KeyNotFoundException)(Sub() SBOTools.DI.Documents.ObjectTypeToTableName(BoObjectTypes.oBusinessPartners))
    End Sub
End Class
