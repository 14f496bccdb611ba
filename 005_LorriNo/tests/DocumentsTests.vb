' Documents saved with corrections.
Public Class DocumentsTests
    ''' <summary>A quotation with one line per item, quantity 1 at 10.</summary>
    Private Shared Function Quote(ParamArray items() As String) As SAPbobsCOM.Documents
        Dim d As SAPbobsCOM.Documents = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        For i = 0 To items.Length - 1
            ' A new document already has its first line, so Add is called only before each line
            ' after it.
            If i > 0 Then d.Lines.Add()
            d.Lines.ItemCode = items(i) : d.Lines.Quantity = 1 : d.Lines.UnitPrice = 10
        Next
        Return d
    End Function

    ''' <summary>
    ''' Late-bound, so the same helper walks Lines and SpecialLines: it positions each index with
    ''' SetCurrentLine, applies f and joins the results with commas; a count of 0 gives an empty
    ''' string.
    ''' </summary>
    Private Shared Function Rows(l As Object, f As Func(Of Object, Object)) As String
        Return String.Join(",", Enumerable.Range(0, l.Count).Select(Function(i)
                                                                       l.SetCurrentLine(i)
                                                                       Return f(l)
                                                                   End Function))
    End Function

    Private Shared Sub Connect()
        TestCompany.Connect()
        ' Quotation header and line tables, with only the columns these tests use.
        TestCompany.Exec("CREATE TABLE OQUT (DocEntry INTEGER, Address TEXT)", "CREATE TABLE QUT1 (DocEntry INTEGER, ItemCode TEXT, Quantity FLOAT, UnitPrice FLOAT)")
    End Sub

    ' The trigger plays the server putting its own price on the first line it stores.
    <Fact> Sub AddAndUpdate_PutBackThePricesTheServerChanged()
        Connect()
        ' Table F makes the trigger act once: it sets the price of the first stored line to 1 and
        ' then marks F, so line B keeps its 10.
        TestCompany.Exec("CREATE TABLE F (N INTEGER)", "CREATE TRIGGER P AFTER INSERT ON QUT1 WHEN NOT EXISTS (SELECT 1 FROM F) BEGIN UPDATE QUT1 SET UnitPrice = 1 WHERE rowid = NEW.rowid; INSERT INTO F VALUES (1); END")
        Dim d = Quote("A", "B")
        Assert.Equal(0, SBOTools.DI.Documents.Add(d))
        ' MIN 10 shows that Add put line A back to the price the document asked for.
        Assert.Equal("10", SBOTools.GetSelect("SELECT MIN(UnitPrice) FROM QUT1"))
        ' Emptying F lets the trigger act again during the update.
        TestCompany.Exec("DELETE FROM F")
        d.GetByKey(1) : d.Lines.UnitPrice = 12
        Assert.Equal(0, SBOTools.DI.Documents.Update(d))
        Assert.Equal("12", SBOTools.GetSelect("SELECT UnitPrice FROM QUT1 WHERE ItemCode = 'A'"))
        ' No transaction is left open, whether the save succeeds or fails.
        Assert.False(SBOTools.SBOcomp.InTransaction)
        ' A new quotation that was never stored cannot be updated, and -1 comes back.
        Assert.Equal(-1, SBOTools.DI.Documents.Update(Quote("X")))
        Assert.False(SBOTools.SBOcomp.InTransaction)
    End Sub

    <Fact> Sub CorrigeDocFromSource_KeepsTheSourceLinesAndSpecialLines()
        TestCompany.Connect()
        Dim s = Quote("A", "B"), d = Quote("X", "A", "B", "C")
        ' The current line is still the last one, B, so B gets quantity 3.
        s.Lines.Quantity = 3
        s.SpecialLines.AfterLineNumber = 0 : s.SpecialLines.Add() : s.SpecialLines.AfterLineNumber = 1
        d.SpecialLines.AfterLineNumber = 5 : d.SpecialLines.Add() : d.SpecialLines.AfterLineNumber = 5
        Assert.True(SBOTools.DI.Documents.CorrigeDocFromSource(s, d))
        ' d ends with the source items and quantities, A1 and B3; X and C are dropped.
        Assert.Equal("A1,B3", Rows(d.Lines, Function(x) x.ItemCode & x.Quantity))
        Assert.Equal("0,1", Rows(d.SpecialLines, Function(x) x.AfterLineNumber))
        ' A second pass finds nothing to correct and returns False.
        Assert.False(SBOTools.DI.Documents.CorrigeDocFromSource(s, d))
    End Sub

    <Fact> Sub Documents_LinesAddressesAndTableNames()
        Connect()
        Dim d = Quote("A", "B", "C")
        ' Removes the first two of three lines, leaving C.
        SBOTools.DI.Documents.RemoveFisrtLines(d, 2)
        Assert.Equal("C", Rows(d.Lines, Function(x) x.ItemCode))
        SBOTools.DI.Documents.ClearLines(d)
        ' After ClearLines the line count is 0, so Rows gives an empty string.
        Assert.Equal("", Rows(d.Lines, Function(x) x.ItemCode))
        Dim b = Quote("A"), t = Quote("A")
        b.Address = "1 rue A" : b.Address2 = "2 rue B" : b.AddressExtension.ShipToCity = "Paris"
        ' t is stored, then reloaded as DocEntry 1, so there is a saved document for the update to
        ' change.
        t.Add() : t.GetByKey(1)
        Assert.Equal(0, SBOTools.DI.Documents.UpdateAdressesfromBaseDocument(b, t))
        ' The first address is read from the database; the second address and the ship-to city are
        ' read from t itself.
        Assert.Equal("1 rue A Paris", SBOTools.GetSelect("SELECT Address FROM OQUT") & t.Address2 & " " & t.AddressExtension.ShipToCity)
        t = Quote("A") : t.Address = "1 rue A"
        ' With the options True, False the document that was never stored gives 0; with the
        ' defaults, on the next line, the same document gives -1.
        Assert.Equal(0, SBOTools.DI.Documents.UpdateAdressesfromBaseDocument(b, t, True, False))
        Assert.Equal(-1, SBOTools.DI.Documents.UpdateAdressesfromBaseDocument(b, t))
        ' oOrders maps to RDR and INV back to oInvoices; an unknown table name gives -1, and an
        ' object with no document table throws KeyNotFoundException.
        Assert.Equal("RDR", SBOTools.DI.Documents.ObjectTypeToTableName(SAPbobsCOM.BoObjectTypes.oOrders))
        Assert.Equal(SAPbobsCOM.BoObjectTypes.oInvoices, SBOTools.DI.Documents.TableNameToObjType("INV"))
        Assert.Equal(-1, CInt(SBOTools.DI.Documents.TableNameToObjType("XYZ")))
        Assert.Throws(Of KeyNotFoundException)(Sub() SBOTools.DI.Documents.ObjectTypeToTableName(SAPbobsCOM.BoObjectTypes.oBusinessPartners))
    End Sub

    ' The second save, which puts back the price the server changed, is refused: nothing is kept.
    <Fact> Sub Add_RollsBackWhenTheCorrectingUpdateFails()
        Connect()
        ' Trigger P changes each stored line's price to 1, so Add must correct it with an update,
        ' and trigger U refuses any update of OQUT.
        TestCompany.Exec("CREATE TRIGGER P AFTER INSERT ON QUT1 BEGIN UPDATE QUT1 SET UnitPrice = 1 WHERE rowid = NEW.rowid; END",
                         "CREATE TRIGGER U BEFORE UPDATE ON OQUT BEGIN SELECT RAISE(ABORT, 'refusé'); END")
        ' No folder "c:" here: the refused document cannot be written, and its error code still comes back.
        TestCompany.InFolderWithoutC(Sub() Assert.Equal(-1, SBOTools.DI.Documents.Add(Quote("A"))))
        ' The refused correction undoes the whole Add: no open transaction and no header row.
        Assert.False(SBOTools.SBOcomp.InTransaction)
        Assert.Equal("0", SBOTools.GetSelect("SELECT COUNT(*) FROM OQUT"))
    End Sub

    <Fact> Sub CorrigeDocFromSource_SpecialLinesOfBothDocumentsOnly()
        TestCompany.Connect()
        Dim s = Quote("A"), d = Quote("A")
        s.SpecialLines.AfterLineNumber = 0 : s.SpecialLines.Add() : s.SpecialLines.AfterLineNumber = 0
        d.SpecialLines.AfterLineNumber = 3
        Assert.True(SBOTools.DI.Documents.CorrigeDocFromSource(s, d))
        ' d keeps its single special line, now after 0, and gets none of the extra lines that s
        ' has.
        Assert.Equal("0", Rows(d.SpecialLines, Function(x) x.AfterLineNumber))
        d.SpecialLines.AfterLineNumber = 3
        ' Reversed, s keeps both of its special lines; only the first, which d also has, takes the
        ' 3 from d.
        SBOTools.DI.Documents.CorrigeDocFromSource(d, s)
        Assert.Equal("3,0", Rows(s.SpecialLines, Function(x) x.AfterLineNumber))
    End Sub
End Class
