' Copying master data through their XML.
Public Class XmlCopyTests
    <Fact> Sub CopyBusinessPartnerAndCards_GiveUnsavedCopiesOfTheRecords()
        TestCompany.Connect("L11")
        ' The copy leaves its XML in c:\ (a folder "c:" here).
        IO.Directory.CreateDirectory("c:")
        ' C1 has series 7 and two contacts. Equipment card 5 and contract 3 also belong to C1, and
        ' the copies are checked against these rows.
        TestCompany.Exec("CREATE TABLE OCRD (CardCode TEXT, CardName TEXT, Series INT)", "CREATE TABLE OCPR (CardCode TEXT, Name TEXT)",
                         "INSERT INTO OCRD VALUES ('C1', 'Alpha', 7)", "INSERT INTO OCPR VALUES ('C1', 'Ann'), ('C1', 'Bob')",
                         "CREATE TABLE OINS (insID INT, CustomerCode TEXT, ItemCode TEXT, InternalSerialNum TEXT)", "INSERT INTO OINS VALUES (5, 'C1', 'PUMP', 'SN1')",
                         "CREATE TABLE OCTR (ContractID INT, CustomerCode TEXT, Description TEXT, ContractType TEXT, EndDate TEXT)",
                         "INSERT INTO OCTR VALUES (3, 'C1', 'Care', 'S', '2030-01-31')")
        Dim c = SBOTools.SBOcomp
        Dim b As SAPbobsCOM.BusinessPartners = c.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
        Assert.True(b.GetByKey("C1"))
        ' The copy is a new, unsaved partner that keeps the code, name and contacts but has series
        ' 0 instead of 7. On failure it is Nothing, and LastErrorString gives the reason.
        Dim nb = SBOTools.CopyBusinessPartner(b)
        Assert.True(nb IsNot Nothing, SBOTools.LastErrorString)
        Assert.Equal({"C1", "Alpha", "Bob", "0"}, {nb.CardCode, nb.CardName, GetLine(nb.ContactEmployees, 1).Name, nb.Series.ToString})
        ' Only a new code is needed to store the copy, and its contacts are then stored under C2.
        nb.CardCode = "C2"
        Assert.Equal(0, nb.Add())
        Assert.Equal("Ann,Bob", SBOTools.GetSelect("SELECT group_concat(Name) FROM OCPR WHERE CardCode='C2'"))

        Dim e As SAPbobsCOM.CustomerEquipmentCards = c.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        Assert.True(e.GetByKey(5))
        ' The equipment card copy keeps its number, item and serial.
        Dim ne = SBOTools.CopyCustomerEquipmentCards(e)
        Assert.Equal({"5", "PUMP", "SN1"}, {ne.EquipmentCardNum.ToString, ne.ItemCode, ne.InternalSerialNum})

        Dim s As SAPbobsCOM.ServiceContracts = c.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        Assert.True(s.GetByKey(3))
        ' The contract copy keeps its description, and type S reads back as ct_SerialNumber.
        Dim ns = SBOTools.CopyServiceContracts(s)
        Assert.Equal({"Care", "ct_SerialNumber"}, {ns.Description, ns.ContractType.ToString})
        Dim d As SAPbobsCOM.ServiceContracts = c.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        ' This fills an existing contract rather than returning a new one. End date, description
        ' and type come across, while the customer code stays empty.
        SBOTools.CopyInfosOfCS(s, d)
        Assert.Equal({"Care", "ct_SerialNumber", "2030-01-31", ""}, {d.Description, d.ContractType.ToString, d.EndDate.ToString("yyyy-MM-dd"), d.CustomerCode})
    End Sub

    ''' <summary>
    ''' Moves a line collection to line i through late binding, because T has no constraint that
    ''' exposes SetCurrentLine. It returns the same object, so the call can sit inside an
    ''' expression.
    ''' </summary>
    Private Shared Function GetLine(Of T)(l As T, i As Integer) As T
        CObj(l).SetCurrentLine(i)
        Return l
    End Function

    <Fact> Sub CleanBP_DropsDiscountGroupsOfMissingObjectsAndTheUnsetBank()
        TestCompany.Connect("L11B")
        ' Only item group 100 exists, and the manufacturer table is empty.
        TestCompany.Exec("CREATE TABLE OITB (ItmsGrpCod INT)", "INSERT INTO OITB VALUES (100)", "CREATE TABLE OMRC (FirmCode INT)")
        Dim b As SAPbobsCOM.BusinessPartners = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
        ' The first two lines keep the default base type and point at 100 and 999. The third
        ' points at manufacturer 100, which is absent from the empty OMRC table.
        b.DiscountGroups.ObjectEntry = "100"
        b.DiscountGroups.Add() : b.DiscountGroups.ObjectEntry = "999"
        b.DiscountGroups.Add() : b.DiscountGroups.BaseObjectType = SAPbobsCOM.DiscountGroupBaseObjectEnum.dgboManufacturer : b.DiscountGroups.ObjectEntry = "100"
        ' A bank code of -1 followed by a space counts as unset.
        b.DefaultBankCode = "-1 "
        SBOTools.CleanBP(b)
        ' Only the line for 100 survives, and the bank code is cleared.
        Assert.Equal(1, b.DiscountGroups.Count)
        b.DiscountGroups.SetCurrentLine(0)
        Assert.Equal({"100", ""}, {b.DiscountGroups.ObjectEntry, If(b.DefaultBankCode, "")})
    End Sub

    <Fact> Sub CopyBusinessPartner_ReportsAFailureWhereItsXmlCannotBeKept()
        TestCompany.Connect("L11C")
        TestCompany.Exec("CREATE TABLE OCRD (CardCode TEXT, CardName TEXT, Series INT)", "INSERT INTO OCRD VALUES ('C1', 'Alpha', 7)")
        Dim b As SAPbobsCOM.BusinessPartners = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
        Assert.True(b.GetByKey("C1"))
        ' No folder "c:" here: the XML cannot be written.
        TestCompany.InFolderWithoutC(Sub()
                                         ' Reset first, so that the -1 checked below comes from
                                         ' this call. The failure returns Nothing instead of
                                         ' throwing.
                                         SBOTools.LastErrorNum = 0
                                         Assert.Null(SBOTools.CopyBusinessPartner(b))
                                         Assert.Equal(-1, SBOTools.LastErrorNum)
                                     End Sub)
    End Sub
End Class
