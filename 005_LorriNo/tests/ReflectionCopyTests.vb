' Copying and comparing DI objects by reflection.
Public Class ReflectionCopyTests
    ''' <summary>
    ''' Each test calls this first to connect a fresh company file and create the tables that the DI
    ''' objects read and write. The two CUFD rows give OCRD the user fields U_Zone, with default Z1,
    ''' and U_Note, which the user-field tests below depend on.
    ''' </summary>
    Private Shared Sub Tables()
        TestCompany.Connect("L10")
        ' OITB holds item group 100, so the discount group line that BP sets points at a group
        ' that exists.
        TestCompany.Exec("CREATE TABLE OCRD (CardCode TEXT, CardName TEXT, CardType TEXT, ContactPerson TEXT, U_Zone TEXT, U_Note TEXT)",
                         "CREATE TABLE OCPR (CardCode TEXT, Name TEXT)", "CREATE TABLE CRD1 (CardCode TEXT, AddressName TEXT, City TEXT)",
                         "CREATE TABLE OITB (ItmsGrpCod INT)", "INSERT INTO OITB VALUES (100)",
                         "INSERT INTO CUFD (TableID, FieldID, AliasID, TypeID, Dflt) VALUES ('OCRD', 0, 'Zone', 'A', 'Z1'), ('OCRD', 1, 'Note', 'A', NULL)")
    End Sub

    ''' <summary>
    ''' Builds an unsaved partner with one discount group line and one contact line per name. The
    ''' first name fills the line the object already has, and Add runs only before each further
    ''' name: BP("C2","Beta","X","Y","Z") gives three contact lines, and no names leaves the single
    ''' line empty.
    ''' </summary>
    Private Shared Function BP(code As String, name As String, ParamArray contacts() As String) As SAPbobsCOM.BusinessPartners
        Dim b As SAPbobsCOM.BusinessPartners = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
        b.CardCode = code : b.CardName = name
        b.DiscountGroups.BaseObjectType = SAPbobsCOM.DiscountGroupBaseObjectEnum.dgboItemGroups : b.DiscountGroups.ObjectEntry = "100"
        For i = 0 To contacts.Length - 1
            If i > 0 Then b.ContactEmployees.Add()
            b.ContactEmployees.Name = contacts(i)
        Next
        Return b
    End Function

    <Fact> Sub UpdateBusinessPartner_Sequential_CopiesAPartnerStepByStep()
        Tables()
        ' b2 starts with three contacts and b1 with two, so after the copy the destination must
        ' hold just Ann and Bob, as the OCPR query below checks.
        Dim b1 = BP("C1", "Alpha", "Ann", "Bob"), b2 = BP("C2", "Beta", "X", "Y", "Z")
        b1.CardType = SAPbobsCOM.BoCardTypes.cSupplier : b1.Addresses.AddressName = "HQ" : b1.Addresses.City = "Lyon"
        b1.UserFields.Fields.Item("U_Zone").Value = "Z9"
        ' Both partners are stored first. Add returns 0 on success in the DI API.
        Assert.Equal(0, b1.Add()) : Assert.Equal(0, b2.Add())
        ' Cleared so that the check after the update sees only an error this call sets.
        SBOTools.LastErrorNum = 0
        ' CardCode is excluded, so the destination keeps its own key C2 while name, type, address
        ' and user field come from b1.
        SBOTools.UpdateBusinessPartner_Sequential(b1, b2, New ArrayList From {"CardCode"})
        Assert.Equal(0, SBOTools.LastErrorNum)
        ' A blank partner is read back by key, so the checks see what was stored rather than the
        ' b2 held in memory.
        Dim r = BP("", "")
        Assert.True(r.GetByKey("C2"))
        ' CardType is compared through its enum member name, cSupplier.
        Assert.Equal({"Alpha", "cSupplier", "Lyon", "Z9"}, {r.CardName, r.CardType.ToString, r.Addresses.City, r.UserFields.Fields.Item("U_Zone").Value})
        Assert.Equal("Ann,Bob", SBOTools.GetSelect("SELECT group_concat(Name) FROM OCPR WHERE CardCode='C2'"))
        ' The bank account line takes the destination's code.
        Assert.True(SBOTools.CompareSboObjectFromAnother(b1, b2, "BusinessPartners", New ArrayList From {"CardCode", "BPCode"}))
    End Sub

    <Fact> Sub CompareSboObjectFromAnother_MapsLineValuesThroughTheThreeTables()
        Tables()
        ' The two partners differ only in their key and in their single contact name, Ann against
        ' Anna.
        Dim a = BP("A", "N", "Ann"), b = BP("B", "N", "Anna")
        Dim ex As New ArrayList From {"CardCode"}
        ' Without equivalence tables, the differing contact name makes the comparison fail.
        Assert.False(SBOTools.CompareSboObjectFromAnother(a, b, "BusinessPartners", ex))
        ' The tables are keyed by field name, and each maps one value to another: the source table
        ' takes Ann to K, the destination table takes K to Anna, and the reverse table takes Anna
        ' back to K.
        Dim src As New Hashtable From {{"Name", New Hashtable From {{"Ann", "K"}}}}, dst As New Hashtable From {{"Name", New Hashtable From {{"K", "Anna"}}}}
        Dim rev As New Hashtable From {{"Name", New Hashtable From {{"Anna", "K"}}}}
        ' Ann goes through K to Anna, which is b's value, so the lines now compare equal.
        Assert.True(SBOTools.CompareSboObjectFromAnother(a, b, "BusinessPartners", ex, Nothing, src, dst, rev))
        ' A second, empty contact line on b makes the line counts 1 against 2.
        b.ContactEmployees.Add()
        ' The differences are written to the stream as semicolon-separated text, which is read
        ' back once the writer is closed.
        Dim f = IO.Path.GetTempFileName
        Using sw As New IO.StreamWriter(f)
            Assert.False(SBOTools.CompareSboObjectFromAnother(a, b, "BusinessPartners", ex, sw))
        End Using
        Assert.Contains("ContactEmployees;nombre d'éléments différents", IO.File.ReadAllText(f))
        ' A line is matched on its values first: "Anna" is found on line 0 of b.
        Assert.Equal(0, SBOTools.checkAllLines(b.ContactEmployees, b.ContactEmployees, "ContactEmployees", New ArrayList))
        ' a's current line, Ann, matches no line of b, so -1 marks it as not found.
        Assert.Equal(-1, SBOTools.checkAllLines(a.ContactEmployees, b.ContactEmployees, "ContactEmployees", New ArrayList))
    End Sub

    <Fact> Sub UpdateSboObjectFromAnother_TranslatesThroughTablesAndStopsOnAMissingValue()
        Tables()
        Dim a = BP("A", "Alpha"), b = BP("B", "Beta")
        Dim src As New Hashtable From {{"CardName", New Hashtable From {{"Alpha", "K"}}}}
        ' Only CardName has tables: Alpha maps to K in the source table and K to Gamma in the
        ' destination table, so b gets Gamma. CardCode is excluded and stays B.
        SBOTools.UpdateSboObjectFromAnother(a, b, "BusinessPartners", New ArrayList From {"CardCode"}, Nothing, False, src, New Hashtable From {{"CardName", New Hashtable From {{"K", "Gamma"}}}})
        Assert.Equal({"B", "Gamma"}, {b.CardCode, b.CardName})
        ' The destination table for CardName is empty, so K has no target. The call records error
        ' -1 with a message that names the field, and it does not throw.
        SBOTools.UpdateSboObjectFromAnother(a, b, "BusinessPartners", Nothing, Nothing, False, src, New Hashtable From {{"CardName", New Hashtable}})
        Assert.Equal(-1, SBOTools.LastErrorNum)
        Assert.EndsWith("La valeur n'existe pas (CardName)", SBOTools.LastErrorString)
        ' An unknown object type name is reported through LastErrorString, which contains that
        ' name.
        SBOTools.UpdateSboObjectFromAnother(a, b, "NoSuchObject")
        Assert.Contains("NoSuchObject", SBOTools.LastErrorString)
    End Sub

    <Fact> Sub XMLRemoveReadOnly_DropsReadOnlyAndExcludedFields()
        Tables()
        ' A new, unsaved quotation supplies the XML to prune.
        Dim d As SAPbobsCOM.Documents = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        Dim x As New Xml.XmlDocument
        x.LoadXml(d.GetAsXML)
        ' Removes from the Documents section under /BOM/BO both the read-only fields and the
        ' listed CardName.
        SBOTools.XMLRemoveReadOnly(x, "Documents", "/BOM/BO", New ArrayList From {"CardName"})
        Assert.Equal(0, SBOTools.LastErrorNum)
        ' DocEntry goes as read-only, while DocNum stays.
        Assert.Null(x.SelectSingleNode("/BOM/BO/Documents/row/DocEntry"))
        Assert.Null(x.SelectSingleNode("/BOM/BO/Documents/row/CardName"))
        Assert.NotNull(x.SelectSingleNode("/BOM/BO/Documents/row/DocNum"))
        ' An unknown section name sets LastErrorNum to -1.
        SBOTools.XMLRemoveReadOnly(x, "NoSuchObject")
        Assert.Equal(-1, SBOTools.LastErrorNum)
    End Sub

    <Fact> Sub DI_SetValueThroughReflectorAndUserFieldsCopy()
        Tables()
        Dim a = BP("A", "Alpha"), b = BP("B", "Beta")
        ' An enum member name goes through its valid value (slip: parsed against the object's type).
        Assert.True(SBOTools.DI.SetValueThroughReflector(a, "CardType", "cSupplier", "BusinessPartners"))
        Assert.Equal(SAPbobsCOM.BoCardTypes.cSupplier, a.CardType)
        ' S is not a member name of the enum, so the call returns False instead of throwing.
        Assert.False(SBOTools.DI.SetValueThroughReflector(a, "CardType", "S", "BusinessPartners"))
        ' User fields are set by their U_ name through the same call.
        Assert.True(SBOTools.DI.SetValueThroughReflector(a, "U_Note", "n", "BusinessPartners"))
        ' An unknown property throws, unlike a bad value, which only returns False.
        Assert.Throws(Of Exception)(Sub() SBOTools.DI.SetValueThroughReflector(a, "NoProp", "1", "BusinessPartners"))
        a.UserFields.Fields.Item("U_Zone").Value = "Z9"
        ' The default call brings U_Zone across but leaves b's U_Note empty, although a holds n.
        ' Passing False as the third argument copies U_Note as well.
        SBOTools.DI.UserFieldsCopy(a, b)
        Assert.Equal({"Z9", ""}, {b.UserFields.Fields.Item("U_Zone").Value, b.UserFields.Fields.Item("U_Note").Value})
        SBOTools.DI.UserFieldsCopy(a, b, False)
        Assert.Equal("n", b.UserFields.Fields.Item("U_Note").Value)
    End Sub

    <Fact> Sub XMLRemoveReadOnly_CleansTheLineWhenTheHeaderHasAFieldOfTheSameName()
        Tables()
        Dim d As SAPbobsCOM.Documents = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        d.Lines.ItemCode = "I1"
        Dim x As New Xml.XmlDocument
        x.LoadXml(d.GetAsXML)
        ' Only the Document_Lines section is named, so DiscountPercent leaves the line row while
        ' the header field of the same name stays.
        SBOTools.XMLRemoveReadOnly(x, "Document_Lines", "/BOM/BO", New ArrayList From {"DiscountPercent"})
        Assert.Null(x.SelectSingleNode("/BOM/BO/Document_Lines/row/DiscountPercent"))
        Assert.NotNull(x.SelectSingleNode("/BOM/BO/Documents/row/DiscountPercent"))
    End Sub

    <Fact> Sub CompareSboObjectFromAnother_ReportsValuesWithoutEquivalenceAndFieldsPastTheDestinationCount()
        Tables()
        Dim ex As New ArrayList From {"CardCode"}
        ' Both partners have the name N and the contact Ann, so any difference found comes from
        ' the tables.
        Dim a = BP("A", "N", "Ann"), b = BP("B", "N", "Ann")
        ' A value missing from the source table has no equivalence: a difference, in the header as in a line.
        Dim src As New Hashtable From {{"CardName", New Hashtable}}, dst As New Hashtable From {{"CardName", New Hashtable From {{"K", "N"}}}}
        ' The source table for CardName is empty, so N has no key, and the comparison reports a
        ' difference even though both names are N.
        Assert.False(SBOTools.CompareSboObjectFromAnother(a, b, "BusinessPartners", ex, Nothing, src, dst, New Hashtable From {{"CardName", New Hashtable}}))
        Dim f = IO.Path.GetTempFileName
        Using sw As New IO.StreamWriter(f)
            Assert.False(SBOTools.CompareSboObjectFromAnother(a, b, "BusinessPartners", ex, sw, New Hashtable From {{"Name", New Hashtable}},
                                                              New Hashtable From {{"Name", New Hashtable From {{"K", "Ann"}}}}, New Hashtable From {{"Name", New Hashtable}}))
        End Using
        Assert.Contains("Name (Ligne 1);;Index introuvable", IO.File.ReadAllText(f))
        ' The source has one user field more, in front: its last field is still compared by name.
        TestCompany.Exec("INSERT INTO CUFD (TableID, FieldID, AliasID, TypeID) VALUES ('OCRD', -1, 'First', 'A')")
        ' c has the extra user field First, added in front by the CUFD row with FieldID -1. Its
        ' U_Note holds n, while b's is empty.
        Dim c = BP("C", "N", "Ann")
        c.UserFields.Fields.Item("U_Note").Value = "n"
        ' c and b share their name and their contact, so the result rests on the user fields,
        ' where only c has U_Note set.
        Assert.False(SBOTools.CompareSboObjectFromAnother(c, b, "BusinessPartners", ex))
    End Sub
End Class
