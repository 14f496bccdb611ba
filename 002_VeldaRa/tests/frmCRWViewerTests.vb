Imports CrystalDecisions.CrystalReports.Engine

' Needs an X display (xvfb-run) and the CUPS printer "PDF". Modal dialogs are answered by a timer.
Public Class frmCRWViewerTests
    Implements IDisposable

    Const App = "VeldaRaTests", Printer = "PDF"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder and form.
    ''' </summary>
    Private ReadOnly Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    Private ReadOnly Sub1 As String
    Private ReadOnly Report As New ReportDocument
    Private ReadOnly Form As frmCRWViewer
    Private ReadOnly Answers As New Queue(Of String), Messages As New List(Of String), Seen As New HashSet(Of Form)
    ''' <summary>
    ''' The timer ticks every 200 ms on the UI thread. It answers the modal dialogs that block
    ''' AskForPrint, PrintToPrinter and the export.
    ''' </summary>
    Private WithEvents Driver As New Timer With {.Interval = 200, .Enabled = True}

    Sub New()
        ' An empty file is enough to be loaded as the report.
        IO.File.WriteAllText(IO.Path.Combine(Dir, "Ventes.rpt"), "")
        Report.Load(IO.Path.Combine(Dir, "Ventes.rpt"))
        ObsaTix.Objets.LocalSaveSetting(App, "Config", "RepertoireExport", Dir)
        ' The form reads its export folder and its printer from these settings of App.
        ObsaTix.Objets.LocalSaveSetting(App, "Config", "Printer", Printer)
        Form = New frmCRWViewer With {.AppName = App, .report = Report}
        Form.Show()
        Sub1 = IO.Directory.CreateDirectory(IO.Path.Combine(Dir, "sub")).FullName
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Driver.Dispose()
        Form.Close()
    End Sub

    ' "OK" accepts the dialog, "No" answers No, another text is typed as the file name and accepted; with no answer left it is closed.
    Private Sub Driver_Tick() Handles Driver.Tick
        Dim d = Application.OpenForms(Application.OpenForms.Count - 1)
        ' Only modal forms are handled, each of them once, through Seen.
        If Not d.Modal OrElse Not Seen.Add(d) Then Return
        ' A form with a private msgbox_text field is a message box, so its text is recorded for
        ' the asserts.
        Dim m = d.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If m IsNot Nothing Then Messages.Add(m.GetValue(d))
        Dim a = If(Answers.Count = 0, Nothing, Answers.Dequeue())
        If a Is Nothing Then
            d.Close()
        ElseIf a = "No" Then
            d.DialogResult = DialogResult.No
        Else
            ' Any other answer is typed into the editable combo box, the file name, before the
            ' dialog is accepted.
            If a <> "OK" Then d.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = a
            d.AcceptButton.PerformClick()
        End If
    End Sub

    Private Sub Export(ParamArray answers() As String)
        Array.ForEach(answers, AddressOf Me.Answers.Enqueue)
        ' The answers are queued first, because the click opens the dialogs that the timer
        ' answers. The second item of the first menu starts the export.
        CType(CType(Form.Controls("MenuStrip2"), MenuStrip).Items(0), ToolStripMenuItem).DropDownItems(1).PerformClick()
    End Sub

    Private Shared Function Jobs() As Integer
        Dim p = Process.Start(New ProcessStartInfo("lpstat", "-W all -o " & Printer) With {.RedirectStandardOutput = True, .UseShellExecute = False})
        ' lpstat -W all lists the printer's jobs, completed ones included, one per line, so each
        ' print adds one line.
        Jobs = p.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Length
        p.WaitForExit()
    End Function

    <Fact>
    Sub ShowsPrintsAndExportsTheReport()
        Assert.Contains("Ventes.rpt", Form.Controls("CrystalReportViewer1").Text)
        Dim before = Jobs()
        Answers.Enqueue("OK")
        Form.AskForPrint()
        Assert.Equal(before + 1, Jobs())
        ' OK accepts the save dialog with its proposed name, Ventes.pdf in the export folder. No
        ' declines opening the file.
        Export("OK", "No")
        Assert.Contains("PortableDocFormat", IO.File.ReadAllText(IO.Path.Combine(Dir, "Ventes.pdf")))
        Assert.Equal({"Export effectué. Ouvrir le fichier?"}, Messages)
    End Sub

    <Fact>
    Sub ExportNamesTheFileAfterTheTitle()
        Report.SummaryInfo.ReportTitle = "VentesMois"
        Export("OK", "No")
        Assert.True(IO.File.Exists(IO.Path.Combine(Dir, "VentesMois.pdf")))
    End Sub

    ' The saved printer is absent: the dialog offers PDF, the user confirms it, and the report prints there.
    <Fact>
    Sub AskForPrintPrintsOnThePrinterChosenInTheDialog()
        ObsaTix.Objets.LocalSaveSetting(App, "Config", "Printer", "Absente")
        Dim before = Jobs()
        Answers.Enqueue("OK")
        Form.AskForPrint()
        ' The printer dialog is answered with OK, and no message box appears.
        Assert.Empty(Messages)
        Assert.Equal(before + 1, Jobs())
        ' The printer chosen in the dialog replaces the saved setting.
        Assert.Equal(Printer, ObsaTix.Objets.LocalGetSetting(App, "Config", "Printer", ""))
    End Sub

    <Fact>
    Sub PrintToPrinterPrintsOrHandsTheErrorBackInSilentMode()
        Dim before = Jobs()
        ' Two copies still add a single job.
        Form.PrintToPrinter(Printer, 2)
        Assert.Equal(before + 1, Jobs())
        ' In silent mode a missing printer throws instead of showing a message.
        Assert.ThrowsAny(Of Exception)(Sub() Form.PrintToPrinter("Absente", 1, True))
        Form.PrintToPrinter("Absente")
        ' Without silent mode, one message names the missing printer.
        Assert.Contains("Absente", Messages.Single())
    End Sub

    <Theory>
    <InlineData("Ventes.doc", "WordForWindows")>
    <InlineData("Ventes.XLS", "Excel")>
    <InlineData("Ventes.rpt", "CrystalReport")>
    Sub ExportWritesTheFormatOfTheExtensionAndRemembersTheFolder(name As String, format As String)
        ' The typed path chooses both the folder and, by its extension, the format. The case of
        ' the extension does not matter.
        Export(IO.Path.Combine(Sub1, name), "No")
        Assert.Contains(format, IO.File.ReadAllText(IO.Path.Combine(Sub1, name)))
        Assert.Equal(Sub1, ObsaTix.Objets.LocalGetSetting(App, "Config", "RepertoireExport", ""))
    End Sub

    <Fact>
    Sub ExportRefusesAnUnknownExtension()
        ' A single answer is given, and the message box that refuses the format is closed once no
        ' answer is left.
        Export(IO.Path.Combine(Sub1, "Ventes.txt"))
        Assert.Equal({"Ce format d'export n'est pas géré"}, Messages)
        ' A refused export leaves the saved folder unchanged.
        Assert.Equal(Dir, ObsaTix.Objets.LocalGetSetting(App, "Config", "RepertoireExport", ""))
    End Sub
End Class
