' Conversions of numbers (company separators), dates, times and search strings.
Public Class ConversionTests
    Inherits SBOTools

    <Fact> Sub Conversions_FollowTheCompanySeparatorsAndTheB1DateForm()
        TestCompany.Connect()
        ' OADM gives thousands '.' and decimal ','. SBOVal reads '1.234,56' as 1234.56, and SBOStr
        ' writes -1234.5 as '-1234,5' with no thousands mark.
        TestCompany.Exec("CREATE TABLE OADM (ThousSep NVARCHAR(1), DecSep NVARCHAR(1))", "INSERT INTO OADM VALUES ('.', ',')")
        Assert.Equal(1234.56, SBOVal("1.234,56"))
        Assert.Equal("-1234,5", SBOStr(-1234.5))
        Assert.Equal(#1/31/2024#, DStr2Date("20240131"))
        ' A string too short for yyyyMMdd gives Nothing, not an exception.
        Assert.Equal(Nothing, DStr2Date("2024"))
        Assert.Equal(New TimeSpan(13, 45, 0), TStr2Time("13:45").TimeOfDay)
        ' 930 is read as hhmm: 9 hours and 30 minutes, with the hour not padded.
        Assert.Equal("9:30", Int2StrTime(930))
        ' Only the date is kept, so 11 PM does not move the day.
        Assert.Equal("20240131", Date2Str(#1/31/2024 11:00:00 PM#))
        Assert.Equal("ab%c[%][_]%", Recherche2SQL("ab*c%_", False, True))
    End Sub

    <Fact> Sub Recherche2SQL_WrapsALeadingWildcard_CleansQuotes_AndTakesTheDefaults()
        Assert.Equal({"%b%", "a%b", "O''N"}, {Recherche2SQL("*b", False, False), Recherche2SQL("a*b", False, False), Recherche2SQL("O'N", True, False)})
        ' The defaults are shared settings and are reset right away; an explicit argument
        ' overrides them, as the second call shows by keeping the quote single.
        Recherche2SQL_DefaultAutoStartWith = True : Recherche2SQL_DefaultAutoStrClean = True
        Dim R = {Recherche2SQL("O'N"), Recherche2SQL("O'N", False)}
        Recherche2SQL_DefaultAutoStartWith = False : Recherche2SQL_DefaultAutoStrClean = False
        Assert.Equal({"O''N%", "O'N%"}, R)
    End Sub
End Class
