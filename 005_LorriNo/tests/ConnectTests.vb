' L1: connecting to the B1 client.
Public Class ConnectTests
    <Fact> Sub Connect_GivesTheUIAndTheDICompanyOfTheClient()
        TestCompany.Connect("SBOCONNECT")
        Assert.Equal("SBOCONNECT", SBOTools.SBOcomp.CompanyDB)
        Assert.True(SBOTools.SBOcomp.Connected)
        Assert.Same(SBOTools.SBOapp.Forms, SBOTools.SBOforms)
        Assert.Equal("1", SBOTools.GetSelect("SELECT 1"))
    End Sub
End Class
