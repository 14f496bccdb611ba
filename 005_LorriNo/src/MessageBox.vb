''' <summary>
''' Fenêtre non modale affichant un message (SBOTools.SetMessageBox)
''' </summary>
Public Class MessageBox
    Inherits Form

    Public Sub New(ByVal pMessage As String, ByVal pTitre As String)
        Dim bOk As New Button With {.Text = "OK", .Dock = DockStyle.Bottom}
        ' Closing is the button's only action. No result is returned to the caller.
        AddHandler bOk.Click, Sub() Close()
        Text = pTitre
        ClientSize = New Size(420, 180)
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        Controls.Add(New Label With {.Text = pMessage, .Dock = DockStyle.Fill, .Padding = New Padding(10)})
        Controls.Add(bOk)
        ' Show is called inside the constructor, so creating the form displays it at once without
        ' blocking the caller.
        Show()
    End Sub
End Class
