' Logging to the file and to the log table.
Public Class LoggingTests
    Inherits SBOTools
    Implements IDisposable

    ''' <summary>
    ''' Points logging at log.txt in the folder returned by Connect, with file logging only, the
    ''' given level and no automatic logging of status messages.
    ''' </summary>
    Private Function LogTo(pLevel As Integer) As String
        LogFile = IO.Path.Combine(TestCompany.Connect(), "log.txt")
        LogInFile = True : LogInDB = False : LogLevel = pLevel : LogAutoType = EnumLogType.LogNone
        Return LogFile
    End Function

    ''' <summary>
    ''' xUnit disposes each test instance, so the logging switches are turned off here and the next
    ''' test does not start with file or database logging on.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        LogInFile = False : LogInDB = False : LogAutoType = EnumLogType.LogNone
    End Sub

    <Fact> Sub Logging_WritesTheFileAndStopsAtTheTSqlOfTheTable()
        Dim f = LogTo(3)
        ' The tables are created; the archive procedure then needs sysobjects (SQL Server only).
        Assert.ThrowsAny(Of Exception)(Function() InitLogTable())
        Assert.True(UDFExists("IXVINOR_SBOTLogArc", "Details") And UDFExists("IXVINOR_SBOTLogP", "LogAutoType"))
        AddLog("one", 1, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
        ' With no level or type given, the line shows level 0 and type -1.
        AddLog("two")
        AddLog("three", SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        ' The system line is written at level 3, the limit set by LogTo(3), and it carries the
        ' company name.
        LogSystemInfos()
        LogInDB = True
        AddLog("four", 2)
        Dim L = IO.File.ReadAllLines(f)
        Assert.Matches("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d - 1 - smt_Warning - .* - one$", L(0))
        Assert.Matches(" - 0 - -1 - .* - two$", L(1))
        Assert.Matches(" - 0 - smt_Error - .* - three$", L(2))
        Assert.Matches(" - 3 - -1 - .* - OS=.*Société=SBODEMO", L(3))
        ' The insert batch is T-SQL: it fails twice, the file says so and the queue is emptied.
        Assert.StartsWith("Attention : impossible d'enregistrer le log", L(5))
        Assert.Equal(0, logs.Count)
    End Sub

    <Fact> Sub Logging_FiltersByLevelAndAutoLogType_AndShowsTheStatusBar()
        Dim f = LogTo(1), Old = Console.Out, Out As New IO.StringWriter
        ' Status bar and message texts are written to the console, which is captured to check that
        ' all six messages are shown whether or not they are logged.
        Console.SetOut(Out)
        ' Level 2 is above LogLevel 1, so this line never reaches the file.
        AddLog("too deep", 2)
        LogAutoType = EnumLogType.LogError
        StatusBarSetText("ok")
        SetStatusBarMessage("bad")
        LogAutoType = EnumLogType.LogWarningAndError
        SetStatusBarMessage("fine", , False)
        StatusBarSetText("careful", , SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
        LogAutoType = EnumLogType.LogAll
        StatusBarSetText("info")
        SetMessageBox("boxed", "Title")
        Console.SetOut(Old)
        Dim L = IO.File.ReadAllLines(f)
        Assert.Equal(2, L.Length)
        Assert.Matches(" - 0 - smt_Error - .* - bad$", L(0))
        Assert.Matches(" - 1 - smt_Warning - .* - careful$", L(1))
        Assert.Equal({"ok", "bad", "fine", "careful", "info", "boxed"}, Out.ToString.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries))
        ' The message window is still open after SetMessageBox returns, so it is found by its
        ' title and closed.
        System.Windows.Forms.Application.OpenForms.OfType(Of MessageBox).Single(Function(b) b.Text = "Title").Close()
    End Sub
End Class
