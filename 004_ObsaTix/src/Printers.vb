''' <summary>
''' Tells whether a printer with exactly this name is installed.
''' </summary>
Public Class Printers
    Public Shared Function Exists(printerName As String) As Boolean
        Return Drawing.Printing.PrinterSettings.InstalledPrinters.Cast(Of String).Contains(printerName)
    End Function
End Class
