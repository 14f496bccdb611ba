' Look-ups in the company tables and raw SQL.
Public Class LookupTests
    Inherits SBOTools

    ''' <summary>
    ''' Seeds one or two rows in each table that is looked up. User manager is a superuser and clerk
    ''' is not.
    ''' </summary>
    Private Sub Company()
        TestCompany.Connect()
        TestCompany.Exec("CREATE TABLE ONNM (ObjectCode NVARCHAR(20), DfltSeries INT)", "INSERT INTO ONNM VALUES ('23', 7)",
            "CREATE TABLE NNM1 (ObjectCode NVARCHAR(20), Series INT, SeriesName NVARCHAR(8))", "INSERT INTO NNM1 VALUES ('23', 7, 'Primary'), ('17', 8, 'Other')",
            "CREATE TABLE OWGT (UnitCode INT, UnitDisply NVARCHAR(20))", "INSERT INTO OWGT VALUES (3, 'kg')",
            "CREATE TABLE OPLN (ListNum INT, ListName NVARCHAR(32))", "INSERT INTO OPLN VALUES (2, 'Retail')",
            "CREATE TABLE ITM1 (ItemCode NVARCHAR(20), PriceList INT, Price FLOAT, Currency NVARCHAR(3))", "INSERT INTO ITM1 VALUES ('I1', 1, 10.5, 'EUR'), ('I1', 2, 9, 'USD')",
            "CREATE TABLE OCRD (CardCode NVARCHAR(15), CardName NVARCHAR(100), ListNum INT)", "INSERT INTO OCRD VALUES ('C1', 'Client', 2)",
            "CREATE TABLE CTR1 (ContractID INT, InsID INT)", "CREATE TABLE OINS (insID INT, instLction NVARCHAR(50))", "INSERT INTO CTR1 VALUES (5, 9)", "INSERT INTO OINS VALUES (9, 'B')",
            "CREATE TABLE OUSR (USER_CODE NVARCHAR(25), SUPERUSER NVARCHAR(1))", "INSERT INTO OUSR VALUES ('manager', 'Y'), ('clerk', 'N')")
        SBOcomp.UserName = "manager"
    End Sub

    <Fact> Sub Lookups_FindSeriesUnitsListsPricesContractsAndPartners()
        Company()
                Assert.Equal(7, GetDefaultSerie(SAPbobsCOM.BoObjectTypes.oQuotations))
        Assert.Equal("Primary", GetIntituleSerie(7, SAPbobsCOM.BoObjectTypes.oQuotations))
        Assert.Equal(3, GetUnitCode("kg"))
        Assert.Equal(1, GetListNum("Retail"))
        ' C1 has ListNum 2, so the price and currency come from ITM1's price list 2, which gives 9
        ' and USD.
        Assert.Equal(9.0, GetItemPrice("I1", "C1"))
        Assert.Equal("USD", GetItemDevise("I1", "C1"))
        ' Contract 5's line points at installation 9, whose location is B.
        Assert.Equal("B", GetInstallLocationContrat(5))
        Assert.Equal("Client", GetCardName("C1"))
        ' The value is passed already quoted, as the WHERE clause needs it.
        Assert.Equal("Client", GetSelectFromWhere("CardName", "OCRD", "CardCode", "'C1'"))
        SQLExec("UPDATE OCRD SET CardName='Changed'")
        Assert.Equal("Changed", GetSelect("SELECT CardName FROM OCRD"))
        Assert.True(IsSuperUser())
    End Sub

    <Fact> Sub Lookups_MissingRowsGiveTheirDefaults_LikeAndOtherUsers()
        Company()
                ' Without an object type, series 8 is found by its number alone. With quotations
                ' it belongs to object 17 instead, so N/A comes back.
                Assert.Equal({"Other", "N/A"}, {GetIntituleSerie(8), GetIntituleSerie(8, SAPbobsCOM.BoObjectTypes.oQuotations)})
        ' With True the name is matched with LIKE, so k% finds kg. Without it the name is compared
        ' as given, and -1 means not found.
        Assert.Equal({3, -1}, {GetUnitCode("k%", True), GetUnitCode("k%")})
        Assert.Equal({1, -1}, {GetListNum("Ret%", True), GetListNum("Ret%")})
        ' With no partner given, the price comes from price list 1, which is 10.5.
        Assert.Equal(10.5, GetItemPrice("I1"))
        Assert.Equal({"", "", "", ""}, {GetInstallLocationContrat(6), GetCardName("C2"), GetSelectFromWhere("CardName", "OCRD", "CardCode", "'C2'"), GetSelect("SELECT 1 WHERE 0")})
        ' GetSelect does not catch an invalid query.
        Assert.ThrowsAny(Of Exception)(Function() GetSelect("SELECT FROM"))
        SBOcomp.UserName = "clerk"
        Assert.False(IsSuperUser())
        SBOcomp.UserName = "nobody"
        Assert.False(IsSuperUser())
        SBOcomp.UserName = "manager"
        SQLExec("DROP TABLE OUSR")
        ' With the user table gone, IsSuperUser returns False instead of throwing.
        Assert.False(IsSuperUser())
    End Sub
End Class
