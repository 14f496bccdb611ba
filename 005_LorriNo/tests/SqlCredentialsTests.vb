' SQL credentials kept by save mode, the AskSqlCon dialog, the connections built from them.
Public Class SqlCredentialsTests
    ''' <summary>Fills and accepts each dialog of type T that opens while the timer runs (as a person would).</summary>
    Friend Shared Function Answer(Of T As Windows.Forms.Form)(fill As Action(Of T)) As Windows.Forms.Timer
        Dim tm As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                For Each f In Windows.Forms.Application.OpenForms.OfType(Of T).ToList
                                    fill(f)
                                    f.DialogResult = Windows.Forms.DialogResult.OK
                                Next
                            End Sub
        tm.Start()
        Return tm
    End Function

    <Fact> Sub CheckSQLInfo_AsksTheLoginThenOpensTheADOConnection()
        TestCompany.Connect("L15")
        SBOTools.SBOcomp.DbUserName = "dbu"
        SBOTools.SQLSaveMode = SBOTools.enSQLSaveMode.Local_Registre
        SBOTools.SQLLogin = ""
        Dim asked As String = Nothing
        Using Answer(Of AskSqlCon)(Sub(f)
                                       asked = f.Login
                                       f.Login = "sa" : f.Pass = "pw"
                                   End Sub)
            SBOTools.CheckSQLInfo()
        End Using
        Assert.Equal({"dbu", "sa", "pw"}, {asked, SBOTools.SQLLogin, SBOTools.SQLPassword})
        Assert.EndsWith(";User ID=sa;Password=pw;Initial Catalog=L15", SBOTools.ADO.ADOcnSBO.ConnectionString)
        Assert.Equal(0, CInt(SBOTools.ADO.ADOcnSBO.Execute("SELECT COUNT(*) FROM OUTB").Fields(0).Value))
    End Sub

    <Fact> Sub SQLSaveModes_KeepTheCredentialsApart()
        TestCompany.Connect("L15B")
        Dim m = SBOTools.enSQLSaveMode.Global_Registre
        For Each v In {"g", "l", "d"}
            SBOTools.SQLSaveMode = m
            SBOTools.SQLLogin = v & "1" : SBOTools.SQLPassword = v & "p"
            m = If(v = "g", SBOTools.enSQLSaveMode.Local_Registre, SBOTools.enSQLSaveMode.Database)
        Next
        Dim Read = Function(mode As SBOTools.enSQLSaveMode)
                       SBOTools.SQLSaveMode = mode
                       Return SBOTools.SQLLogin & "/" & SBOTools.SQLPassword
                   End Function
        Assert.Equal({"g1/gp", "l1/lp", "d1/dp", "l1/lp"}, {Read(SBOTools.enSQLSaveMode.Global_Registre), Read(SBOTools.enSQLSaveMode.Local_Registre), Read(SBOTools.enSQLSaveMode.Database), Read(SBOTools.enSQLSaveMode.Auto)})
        Assert.NotEqual("dp", SBOTools.GetSelect("SELECT U_SQLPass FROM ""@IXVINOR_SBOTSQL"""))
        ' Auto falls back from the user's registry to the machine's, then to the company table.
        SBOTools.SQLSaveMode = SBOTools.enSQLSaveMode.Local_Registre : SBOTools.SQLLogin = ""
        Assert.StartsWith("g1/", Read(SBOTools.enSQLSaveMode.Auto))
        SBOTools.SQLSaveMode = SBOTools.enSQLSaveMode.Global_Registre : SBOTools.SQLLogin = ""
        Assert.StartsWith("d1/", Read(SBOTools.enSQLSaveMode.Auto))
        SBOTools.SQLSaveMode = SBOTools.enSQLSaveMode.Local_Registre : SBOTools.SQLLogin = "l1"
        SBOTools.SBOcomp.UseTrusted = True
        Assert.EndsWith("Integrated Security=SSPI;Initial Catalog=L15B", SBOTools.GetConnectionString())
    End Sub

    ' GetADONETcnx is not run: Mono has no OLE DB, and the OleDbConnection it makes ends the process when finalized.
    <Fact> Sub GetSQLDataConnexion_TriesEachStoreAsksAgainThenStopsAtTheServer()
        TestCompany.Connect("L15C")
        SBOTools.SQLSaveMode = SBOTools.enSQLSaveMode.Local_Registre
        SBOTools.SQLLogin = "sa" : SBOTools.SQLPassword = "pw"
        Dim asked = 0
        Using Answer(Of AskSqlCon)(Sub(f) asked += 1)
            Assert.ThrowsAny(Of Exception)(Function() SBOTools.GetSQLDataConnexion())
        End Using
        ' Once for the empty company table, once more before the last try.
        Assert.Equal(2, asked)
        Assert.Equal(SBOTools.enSQLSaveMode.Local_Registre, SBOTools.SQLSaveMode)
    End Sub
End Class
