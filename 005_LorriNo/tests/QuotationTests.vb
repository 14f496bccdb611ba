' Quotations moved to another partner or duplicated.
Public Class QuotationTests
    ''' <summary>
    ''' Quotation DocEntry 1 has number 10 in series 5, is not handwritten, and is for C1 with
    ''' ship-to S1 and salesperson 7. It has one line of 2 PUMP, and CUFD registers U_Ref as its
    ''' user field.
    ''' </summary>
    Private Shared Sub Quotation()
        TestCompany.Exec("CREATE TABLE OQUT (DocEntry INT, DocNum INT, Series INT, HandWritten TEXT, CardCode TEXT, CardName TEXT, ShipToCode TEXT, SalesPersonCode INT, PaymentMethod TEXT, U_Ref TEXT)",
                         "CREATE TABLE QUT1 (DocEntry INT, LineNum INT, ItemCode TEXT, Quantity REAL, ShipToCode TEXT, LineStatus TEXT)",
                         "INSERT INTO CUFD (TableID, FieldID, AliasID, TypeID) VALUES ('OQUT', 0, 'Ref', 'A')",
                         "INSERT INTO OQUT VALUES (1, 10, 5, 'N', 'C1', 'Alpha', 'S1', 7, 'VIR', 'R0')",
                         "INSERT INTO QUT1 VALUES (1, 0, 'PUMP', 2, 'S1', 'C')")
    End Sub

    <Fact> Sub QuotationSuperUpdate_MovesAQuotationToAnotherPartner()
        TestCompany.Connect("L13")
        Quotation()
        ' Another partner gives a new quotation, DocEntry 2. The partner name, salesperson and
        ' line ship-to are cleared, while the series, payment method and line are kept and U_Ref
        ' becomes R2.
        Assert.Equal("2", SBOTools.QuotationSuperUpdate("1", "C2", False, True, , "U_Ref", "R2"))
        Assert.Equal("C2||0|VIR|R2|5|PUMP|2.0|", SBOTools.GetSelect("SELECT CardCode||'|'||CardName||'|'||SalesPersonCode||'|'||PaymentMethod||'|'||U_Ref||'|'||Series||'|'||ItemCode||'|'||Quantity||'|'||QUT1.ShipToCode FROM OQUT JOIN QUT1 USING (DocEntry) WHERE DocEntry=2"))
        ' The source quotation stays with C1 and S1.
        Assert.Equal("C1|S1", SBOTools.GetSelect("SELECT CardCode||'|'||ShipToCode FROM OQUT WHERE DocEntry=1"))
        ' Same partner: the quotation itself is updated.
        Assert.Equal("1", SBOTools.QuotationSuperUpdate("1", "C1", False, False, "S9"))
        ' There are still two quotations, so no copy was made.
        Assert.Equal("S9|2", SBOTools.GetSelect("SELECT ShipToCode||'|'||(SELECT COUNT(*) FROM OQUT) FROM OQUT WHERE DocEntry=1"))
    End Sub

    <Fact> Sub DuplicateClosedQuotations_CopiesWithoutSalesPersonAndFindsByNumber()
        TestCompany.Connect("L13B")
        Quotation()
        ' Quotation 1 is copied into series 8, and the new DocEntry 2 is returned.
        Assert.Equal("2", SBOTools.DuplicateClosedQuotations("1", 8))
        Assert.Equal("C1|Alpha|0|8|PUMP", SBOTools.GetSelect("SELECT CardCode||'|'||CardName||'|'||SalesPersonCode||'|'||Series||'|'||ItemCode FROM OQUT JOIN QUT1 USING (DocEntry) WHERE DocEntry=2"))
        ' Not handwritten: the copies are numbered next in the table.
        Assert.Equal("12", SBOTools.DuplicateClosedQuotations(10))
        ' A missing quotation returns an empty string and sets LastErrorString.
        Assert.Equal("", SBOTools.DuplicateClosedQuotations("99"))
        Assert.Equal("Devis 99 inaccessible.", SBOTools.LastErrorString)
        Assert.Equal("", SBOTools.QuotationSuperUpdate(99, "C2", False, False))
        Assert.Equal("Devis N°99 introuvable.", SBOTools.LastErrorString)
    End Sub

    <Fact> Sub QuotationSuperUpdate_SamePartnerSavesTheUserFieldsGiven()
        TestCompany.Connect("L13C")
        Quotation()
        TestCompany.Exec("ALTER TABLE OQUT ADD U_Ref2 TEXT", "INSERT INTO CUFD (TableID, FieldID, AliasID, TypeID) VALUES ('OQUT', 1, 'Ref2', 'A')")
        ' Each user field name is followed by its value. ShipToCode stays S1 when none is given,
        ' and no quotation is added.
        Assert.Equal("1", SBOTools.QuotationSuperUpdate("1", "C1", False, False, , "U_Ref", "R1", , , , "U_Ref2", "X"))
        Assert.Equal("R1|X|S1|1", SBOTools.GetSelect("SELECT U_Ref||'|'||U_Ref2||'|'||ShipToCode||'|'||(SELECT COUNT(*) FROM OQUT) FROM OQUT WHERE DocEntry=1"))
    End Sub
End Class
