' Stand-in for Crystal Reports (CrystalDecisions): ReportDocument, CrystalReportViewer and ExportFormatType; a report is named by its file, printing sends one page naming it to the printer, export writes a file naming it and the format.
Imports System.Drawing
Imports System.Drawing.Printing

Namespace CrystalDecisions.[Shared]
    Public Enum ExportFormatType
        CrystalReport
        WordForWindows
        Excel
        PortableDocFormat
    End Enum
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class ReportDocument
        Public Property FilePath As String
        ''' <summary>
        ''' Stored but never applied; Crystal Reports filters the report's records by it.
        ''' </summary>
        Public Property RecordSelectionFormula As String = ""
        Public ReadOnly Property SummaryInfo As New SummaryInfo
        Public ReadOnly Property PrintOptions As New PrintOptions

        Public Sub Load(path As String)
            If Not IO.File.Exists(path) Then Throw New IO.FileNotFoundException("Rapport introuvable", path)
            FilePath = path
        End Sub

        Public Overrides Function ToString() As String
            Return (SummaryInfo.ReportTitle & " " & FilePath).Trim
        End Function

        ''' <summary>
        ''' startPageN and endPageN are ignored; Crystal Reports prints only that page range.
        ''' </summary>
        Public Sub PrintToPrinter(nCopies As Integer, collated As Boolean, startPageN As Integer, endPageN As Integer)
            Using d As New PrintDocument
                If Not PrinterSettings.InstalledPrinters.Cast(Of String).Contains(PrintOptions.PrinterName) Then Throw New ArgumentException("Imprimante inconnue : " & PrintOptions.PrinterName)
                d.PrinterSettings.PrinterName = PrintOptions.PrinterName
                d.PrinterSettings.Copies = nCopies
                d.PrinterSettings.Collate = collated
                AddHandler d.PrintPage, Sub(s, e) e.Graphics.DrawString(ToString(), SystemFonts.DefaultFont, Brushes.Black, 50, 50)
                d.Print()
            End Using
        End Sub

        Public Sub ExportToDisk(formatType As [Shared].ExportFormatType, fileName As String)
            IO.File.WriteAllText(fileName, ToString() & vbLf & formatType.ToString & vbLf)
        End Sub
    End Class

    Public Class SummaryInfo
        Public Property ReportTitle As String = ""
    End Class

    Public Class PrintOptions
        Public Property PrinterName As String
    End Class
End Namespace

Namespace CrystalDecisions.Windows.Forms
    Public Class CrystalReportViewer
        Inherits Global.System.Windows.Forms.Label
        Public Property ActiveViewIndex As Integer
        Public Property ShowCloseButton As Boolean
        Public Property ShowExportButton As Boolean
        Public Property ShowGotoPageButton As Boolean
        Public Property ShowGroupTreeButton As Boolean
        Public Property ShowPrintButton As Boolean
        Public Property ShowTextSearchButton As Boolean
        Public Property SelectionFormula As String
        Private _ReportSource As Object

        Public Property ReportSource As Object
            Get
                Return _ReportSource
            End Get
            Set(value As Object)
                _ReportSource = value
                ' Assumes a ReportDocument: a file path string, which the Crystal viewer also
                ' accepts, fails on these late-bound reads.
                Text = value.SummaryInfo.ReportTitle & vbLf & value.FilePath
            End Set
        End Property
    End Class
End Namespace
