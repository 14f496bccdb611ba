' Shows a Crystal Reports ReportDocument in a viewer and lets the user print or export it. The
' caller sets report, AppName and optionally QuantiteCopie before the form loads. Load binds the
' report to the viewer, and the menu handlers then work on that same report. The chosen printer
' and export folder are stored per AppName under "Config" through ObsaTix.Objets, so each
' successful print or export seeds the next dialog. Errors are shown in message boxes instead of
' propagating, except in PrintToPrinter's silent mode.
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine

Public Class frmCRWViewer

    Public AppName As String
    ''' <summary>
    ''' Must be assigned before the form is shown: Load reads it, and a Nothing report ends in the
    ''' error box there.
    ''' </summary>
    Public report As ReportDocument
    ''' <summary>
    ''' Applied only when the printer name passed in or remembered is found by
    ''' ObsaTix.Printers.Exists.
    ''' </summary>
    Public QuantiteCopie As Integer = 1

    Private Sub frmCRWViewer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Activate()
        Me.TopMost = False
        Try
            ' The viewer gets the report's own record selection formula before it receives the
            ' report as its source.
            CrystalReportViewer1.SelectionFormula = report.RecordSelectionFormula
            Me.CrystalReportViewer1.ReportSource = report
        Catch ex As Exception
            MsgBox("frmCRWViewer_Load" & ex.Message & ex.StackTrace, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub AskForPrint(Optional ByVal Printer As String = Nothing)
        Try
            Dim printDialog As New PrintDialog

            'Si printer est égale a nothing on vas prendre l'imprimante par défaut qui est dans les 
            'propriétés systeme de l'applicaion

            If Printer Is Nothing Then
                ' With no saved setting, the dialog's default printer name is used as the
                ' fallback.
                Printer = ObsaTix.Objets.LocalGetSetting(AppName, "Config", "Printer", printDialog.PrinterSettings.PrinterName)
            End If

            printDialog.AllowSomePages = True

            ' If the saved printer no longer exists, the dialog keeps its own printer and copy
            ' count, and QuantiteCopie is ignored.
            If ObsaTix.Printers.Exists(Printer) Then
                printDialog.PrinterSettings.PrinterName = Printer
                printDialog.PrinterSettings.Copies = Me.QuantiteCopie
            End If

            'Si on a pas d'errurs et que l'on click sur ok lors du choix de l'imprimante
            If printDialog.ShowDialog(Me) = DialogResult.OK Then

                Dim iNumCopies As Integer
                Dim iLastPage As Integer
                Dim iFirstPage As Integer

                iLastPage = printDialog.PrinterSettings.ToPage
                iFirstPage = printDialog.PrinterSettings.FromPage
                iNumCopies = printDialog.PrinterSettings.Copies

                report.PrintOptions.PrinterName = printDialog.PrinterSettings.PrinterName

                ' True asks Crystal to collate the copies. The page range and copy count come
                ' straight from the user's choices in the dialog.
                report.PrintToPrinter(iNumCopies, True, iFirstPage, iLastPage)

                ' Reached only after PrintToPrinter returns, so a failed print leaves the
                ' remembered printer unchanged.
                ObsaTix.Objets.LocalSaveSetting(AppName, "Config", "Printer", printDialog.PrinterSettings.PrinterName)

            End If
            'Si on a un erreur sur les tests ci-dessus on la met en eclat...
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, Me.Text)
        End Try
    End Sub

    Public Sub PrintToPrinter(ByVal Printer As String, Optional ByVal nbCopy As Integer = 1, Optional ByVal SilentMode As Boolean = False)
        Try
            report.PrintOptions.PrinterName = Printer
            ' Crystal treats a start and end page of 0 as the whole report.
            report.PrintToPrinter(nbCopy, True, 0, 0)
        Catch ex As Exception
            If SilentMode Then
                ' Rethrows the original exception so a caller printing without the UI can handle
                ' the failure itself.
                Throw
            Else
                MsgBox(ex.Message, MsgBoxStyle.Information, Me.Text)
            End If
        End Try
    End Sub

    Private Sub ImprimerToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ImprimerToolStripMenuItem.Click
        'Appel de l'imprimante
        AskForPrint()
    End Sub

    Private Sub ExporterToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExporterToolStripMenuItem.Click

        Try
            Dim rptToExport As ReportDocument = CType(Me.CrystalReportViewer1.ReportSource, ReportDocument)
            Dim sfd As New SaveFileDialog
            sfd.AutoUpgradeEnabled = False
            sfd.Filter = "pdf (*.pdf)|*.pdf|Documents Word (*.doc)|*.doc|Documents Excel (*.xls)|*.xls|Crystal Report (*.rpt)|*.rpt"
            sfd.InitialDirectory = ObsaTix.Objets.LocalGetSetting(AppName, "Config", "RepertoireExport", Application.StartupPath)

            Dim strFileName As String = ""

            If rptToExport.SummaryInfo.ReportTitle = "" Then
                ' With no title, the name comes from the .rpt path, for example C:\Rep\Facture.rpt
                ' gives Facture.pdf.
                strFileName = New System.IO.FileInfo(rptToExport.FilePath).Name.Replace(".rpt", ".pdf")
            Else
                strFileName = rptToExport.SummaryInfo.ReportTitle & ".pdf"
            End If

            ' The default .pdf name matches the first filter entry.
            sfd.FileName = ObsaTix.Objets.CleanNomFichier(strFileName)

            'Export en PDF
            'compatible avec le filtre par defaut
            If sfd.ShowDialog() = DialogResult.OK Then

                Dim FileName As String = sfd.FileName

                ' The text after the last dot is upper-cased, so "Bilan.Pdf" gives "PDF".
                Select Case FileName.Substring(FileName.LastIndexOf(".") + 1).ToUpper
                    Case "PDF"
                        rptToExport.ExportToDisk(CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat, FileName)
                    Case "DOC"
                        rptToExport.ExportToDisk(CrystalDecisions.[Shared].ExportFormatType.WordForWindows, FileName)
                    Case "XLS"
                        rptToExport.ExportToDisk(CrystalDecisions.[Shared].ExportFormatType.Excel, FileName)
                    Case "RPT"
                        rptToExport.ExportToDisk(CrystalDecisions.[Shared].ExportFormatType.CrystalReport, FileName)
                    Case Else
                        MsgBox("Ce format d'export n'est pas géré", MsgBoxStyle.Exclamation, Me.Text)
                        ' Leaving here skips saving the folder and the offer to open the file.
                        Exit Sub
                End Select

                ' The folder is stored as the next InitialDirectory.
                ObsaTix.Objets.LocalSaveSetting(AppName, "Config", "RepertoireExport", System.IO.Path.GetDirectoryName(FileName))

                If MsgBox("Export effectué. Ouvrir le fichier?", MsgBoxStyle.YesNo, Me.Text) = MsgBoxResult.Yes Then
                    System.Diagnostics.Process.Start(FileName)
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, Me.Text)
        End Try

    End Sub

End Class
