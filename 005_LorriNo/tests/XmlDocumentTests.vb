' Documents built as DI XML (XMLHelper.clsDocument and its row sections).
Public Class XmlDocumentTests
    ''' <summary>
    ''' Connects a fresh company with quotation header and line tables, each with one user field: a
    ''' date on the header and text on the lines. It returns an empty quotation built as XML.
    ''' </summary>
    Private Shared Function NewQuote() As XMLHelper.clsDocument
        TestCompany.Connect()
        TestCompany.Exec("CREATE TABLE OQUT (DocEntry INTEGER, CardCode TEXT, HandWritten TEXT, U_When DATE)", "CREATE TABLE QUT1 (DocEntry INTEGER, LineNum INTEGER, ItemCode TEXT, Quantity FLOAT, U_IXVINOR_BDT_TYPE TEXT)",
                         "INSERT INTO CUFD (TableID, FieldID, AliasID, TypeID) VALUES ('OQUT', 0, 'When', 'D'), ('QUT1', 0, 'IXVINOR_BDT_TYPE', 'A')", "CREATE TABLE OITT (Code TEXT, TreeType TEXT)")
        Return New XMLHelper.clsDocument(SAPbobsCOM.BoObjectTypes.oQuotations)
    End Function

    ' The trigger plays the server changing the quantity of the first line it stores.
    <Fact> Sub AddThenUpdate_PutsBackTheQuantityTheServerChanged()
        Dim d = NewQuote()
        d.SetProp("CardCode", "C1") : d.SetProp("HandWritten", "Y")
        d.UserFields.SetField("U_When", "2024-03-06")
        d.Lines.SetProp("LineNum", "0") : d.Lines.SetProp("ItemCode", "A") : d.Lines.SetProp("Quantity", "2")
        d.Lines.Add() : d.Lines.SetProp("LineNum", "1") : d.Lines.SetProp("ItemCode", "B") : d.Lines.SetProp("Quantity", "1")
        d.Expenses.ExpenseCode = 1 : d.Expenses.LineTotal = 5
        d.TaxExtension.SetProp("CityS", "Paris")
        Assert.Equal(0, d.Add())
        ' The stored header joins the code, Y, day 06 of the date, and the line quantities 2 + 1 =
        ' 3.
        Assert.Equal("C1Y06 3", SBOTools.GetSelect("SELECT CardCode || HandWritten || strftime('%d', U_When) || ' ' || (SELECT CAST(SUM(Quantity) AS INT) FROM QUT1) FROM OQUT"))
        ' The trigger fires only while F is empty and fills F itself, so it changes one inserted
        ' line and then stays quiet until F is cleared.
        TestCompany.Exec("CREATE TABLE F (N INTEGER)", "CREATE TRIGGER Q AFTER INSERT ON QUT1 WHEN NOT EXISTS (SELECT 1 FROM F) BEGIN UPDATE QUT1 SET Quantity = 1 WHERE rowid = NEW.rowid; INSERT INTO F VALUES (1); END")
        Dim u As New XMLHelper.clsDocument(SAPbobsCOM.BoObjectTypes.oQuotations)
        Assert.True(u.GetByKey(1))
        ' HandWritten was set to Y and reads back as 1.
        Assert.Equal("1", u.GetProp("HandWritten"))
        u.Lines.SetCurrentLine(0) : u.Lines.SetProp("Quantity", "4")
        ' Update(False) sends 4 for line A, but the trigger sets 1, and that value is kept.
        Assert.Equal(0, u.Update(False))
        Assert.Equal("1", SBOTools.GetSelect("SELECT Quantity FROM QUT1 WHERE ItemCode = 'A'"))
        TestCompany.Exec("DELETE FROM F")
        ' With F emptied, the trigger changes the quantity again, and the default Update puts back
        ' the 4.
        Assert.Equal(0, u.Update())
        Assert.Equal("4", SBOTools.GetSelect("SELECT Quantity FROM QUT1 WHERE ItemCode = 'A'"))
    End Sub

    <Fact> Sub Sections_RowsBatchesExpensesAndAddresses()
        Dim d = NewQuote()
        ' With False as the fourth argument the date is kept as given. Through UserFields.SetField
        ' it is held as yyyyMMdd, that is 20240306.
        d.SetProp("U_When", "2024-03-06", , False)
        Assert.Equal("2024-03-06", d.GetProp("U_When"))
        d.UserFields.SetField("U_When", "2024-03-06")
        Assert.Equal("20240306", d.GetProp("U_When"))
        d.Lines.SetProp("U_IXVINOR_BDT_TYPE", "std", , False)
        d.SetProp("HandWritten", "1")
        ' HandWritten set to 1 reads back as tYES when the second argument of GetProp is False.
        Assert.Equal("tYES", d.GetProp("HandWritten", False))
        For Each i In {"A", "B", "C"}
            ' Add runs only before B and C, because the first line already exists.
            If i <> "A" Then d.Lines.Add()
            d.Lines.SetProp("ItemCode", i)
        Next
        d.Lines.SetCurrentLine(1)
        d.Lines.BatchNumbers.BatchNumber = "L2"
        Assert.Equal("L2 1", d.Lines.GlobalBatchNumbers.GetProp("BatchNumber") & " " & d.Lines.GlobalBatchNumbers.GetProp("BaseLineNumber"))
        d.Lines.SetCurrentLine(0) : d.Lines.MoveCurrentLineToIndex(1)
        d.Lines.SetCurrentLine(0) : d.Lines.Delete()
        Assert.Equal("A", d.Lines.GetProp("ItemCode"))
        Assert.True(d.Lines.SetCurrentLineByField("ItemCode", "C"))
        Assert.Equal(1, d.Lines.CurrentLine)
        Assert.ThrowsAny(Of Exception)(Function() d.Lines.SetCurrentLineByNum(9, True))
        d.TaxExtension.SetProp("CityS", "Paris") : d.AddressExtension.SetProp("BillToCity", "Lyon") : d.TaxExtension.SetProp("StreetNoS", "3")
        ' The address and tax sections share values: CityS shows as ShipToCity, BillToCity as
        ' CityB, and StreetNoS as ShipToStreetNo, while PropExists reports StreetNoS as False.
        Assert.Equal("Paris Lyon 3 False", d.AddressExtension.GetProp("ShipToCity") & " " & d.TaxExtension.GetProp("CityB") & " " & d.AddressExtension.GetProp("ShipToStreetNo") & " " & d.TaxExtension.PropExists("StreetNoS"))
        d.LoadFromXMLString(d.ToString)
        d.Lines.SetCurrentLine(0)
        d.Lines.BatchNumbers.BatchNumber = "L3"
        Assert.Equal("L3", d.Lines.GlobalBatchNumbers.GetProp("BatchNumber"))
        ' TreeType S on item A, which has no row in the empty OITT table, makes Add throw with
        ' nomenclature invalide.
        d.Lines.SetProp("TreeType", "S")
        Assert.Contains("nomenclature invalide pour l'article A", Assert.ThrowsAny(Of Exception)(Function() d.Add()).Message)
    End Sub
End Class
