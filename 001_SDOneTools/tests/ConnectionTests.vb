' The service's settings, connection and log.
Public Class ConnectionTests
    <Fact> Sub InitCnx_ConnectsTheCompanyOfTheSettingsOnceAndLogs()
        Dim s = NewCompany("CNX")
        Dim c = clsSDOne.sbocomp
        Assert.Equal((True, "CNX", "manager"), (c.Connected, c.CompanyDB, c.UserName))
        Assert.Same(c, SBOTools.SBOcomp)
        Assert.Equal(1L, clsSDOne.ADOcnSBO.Execute("SELECT COUNT(*) FROM OCRD").Fields(0).Value)
        clsSDOne.InitCnx("CNX")
        Assert.Same(c, clsSDOne.sbocomp)
        ' A company that lost its connection is connected anew.
        c.Disconnect()
        clsSDOne.InitCnx("CNX")
        Assert.True(clsSDOne.sbocomp.Connected)
        Assert.NotSame(c, clsSDOne.sbocomp)
        ' Settings are read once from the registry, reread when forced.
        s.LogDetail = 1
        ObsaTix.Objets.GlobalSaveSetting("SD-One", "ConfigCon", "ConnectionSettings", s.ToXML)
        Assert.Equal(6, clsSDOne.Settings.LogDetail)
        Assert.Equal(1, clsSDOne.Settings(True).LogDetail)
        clsSDOne._Logger = Nothing
        clsSDOne.logger.AddLog("Erreur", 1)
        clsSDOne.logger.AddLog("Détail", 2)
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d SD-One \[1\] Erreur\r?\n$", Log)
    End Sub
End Class
