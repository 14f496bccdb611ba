' The reading connection's settings, its connection string and, up to the HANA host, its connection.
Public Class ReadingCnxTests
    <Fact> Sub DefineReadingCon_SavesTheDialogThenGivesTheHanaConnectionString()
        TestCompany.Connect("L16")
        Assert.True(SBOTools.initIXVINOR_SBO_READPARAMS())
        ' The table the readers read (slip: created as IXVINOR_B1A_PARAMS).
        Assert.True(SBOTools.UDTExists("IXVINOR_SBO_READPARAMS"))
        ' Without saved settings the server is looked up in SBO-COMMON: a SQL Server host.
        Assert.ThrowsAny(Of Exception)(Function() SBOTools.DefineReadingCon("App"))
        TestCompany.Exec("INSERT INTO ""@IXVINOR_SBO_READPARAMS"" (Code, Name, U_Active, U_Server, U_Port, U_Login, U_Password) VALUES ('App', 'App', 'N', 'old', '1', 'u', '')")
        Dim was As String = Nothing
        Using SqlCredentialsTests.Answer(Of frmReadingParams)(Sub(f)
                                                                      was = f.tSQLServer2.Text & f.cReadingActive.Checked
                                                                      f.cReadingActive.Checked = True : f.tSQLServer2.Text = "hana1" : f.tPort.Text = "30015"
                                                                      f.tSQLLogin2.Text = "SYSTEM" : f.tSQLPassword2.Text = "secret"
                                                                  End Sub)
            Assert.True(SBOTools.DefineReadingCon("App"))
        End Using
        Assert.Equal("oldFalse", was)
        Assert.Equal("Y|1", SBOTools.GetSelect("SELECT U_Active||'|'||COUNT(*) FROM ""@IXVINOR_SBO_READPARAMS"""))
        Assert.NotEqual("secret", SBOTools.GetSelect("SELECT U_Password FROM ""@IXVINOR_SBO_READPARAMS"""))
        Assert.Equal("DRIVER={HDBODBC32};UID=SYSTEM;PWD=secret;SERVERNODE=hana1:30015;DATABASE=L16", SBOTools.GetReadingCnxString("App"))
        Assert.Null(SBOTools.GetReadingCnxString("Other"))
        ' No HANA ODBC driver here: the connection is not opened.
        Assert.Null(SBOTools.GetReadingCnx("App"))
        ' The linked server is made on SQL Server only (master..sysservers).
        Dim cn As New ADODB.Connection With {.ConnectionString = "Data Source=" & SBOTools.SBOcomp.Server & ";Initial Catalog=L16"}
        cn.Open()
        Assert.ThrowsAny(Of Exception)(Sub() SBOTools.CreateHanaLinkedServer("App", cn, "HANA"))
    End Sub
End Class
