' Connecting to the B1 client.
Public Class ConnectTests
    <Fact> Sub Connect_GivesTheUIAndTheDICompanyOfTheClient()
        TestCompany.Connect("SBOCONNECT")
        Assert.Equal("SBOCONNECT", SBOTools.SBOcomp.CompanyDB)
        Assert.True(SBOTools.SBOcomp.Connected)
        ' Assert.Same: SBOforms is the Forms collection of the connected application itself.
        Assert.Same(SBOTools.SBOapp.Forms, SBOTools.SBOforms)
        Assert.Equal("1", SBOTools.GetSelect("SELECT 1"))
    End Sub

    <Fact> Sub ConnectSboAlt_CreatesItsTableAsksOnceAndHandsOnTheSession()
        TestCompany.Connect("SBOALT")
        SBOTools.SQLSaveMode = SBOTools.enSQLSaveMode.Local_Registre
        SBOTools.SQLLogin = "sa" : SBOTools.SQLPassword = "pw"
        Dim asked = 0
        ' The AskSqlCon dialog is answered by this callback, which counts each time it is shown
        ' and fills in the alternate login and password.
        Using SqlCredentialsTests.Answer(Of AskSqlCon)(Sub(f)
                                                               asked += 1
                                                               f.Login = "alt" : f.Pass = "secret"
                                                           End Sub)
            SBOTools.ConnectSboAlt("L1Alt")
            ' A second call with the same name does not show the dialog again, so asked stays at
            ' 1.
            SBOTools.ConnectSboAlt("L1Alt")
        End Using
        Assert.Equal(1, asked)
        Assert.True(SBOTools.SBOcomp_Alt.Connected)
        ' The alternate company uses the login from the dialog and the database of the UI company.
        Assert.Equal({"alt", "secret", "SBOALT"}, {SBOTools.SBOcomp_Alt.UserName, SBOTools.SBOcomp_Alt.Password, SBOTools.SBOcomp_Alt.CompanyDB})
    End Sub
End Class
