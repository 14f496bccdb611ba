''' <summary>
''' Paramètres de la connexion de lecture (serveur, port, login, mot de passe)
''' </summary>
Public Class frmReadingParams
    Inherits Form

    ''' <summary>
    ''' These fields are public so the caller can read and set the settings directly; the password
    ''' box masks its text.
    ''' </summary>
    Public cReadingActive As New CheckBox With {.Text = "Connexion de lecture active", .Location = New Point(12, 12), .AutoSize = True}
    Public tSQLServer2 As New TextBox
    Public tPort As New TextBox
    Public tSQLLogin2 As New TextBox
    Public tSQLPassword2 As New TextBox With {.UseSystemPasswordChar = True}

    Public Sub New()
        Dim bOk As New Button With {.Text = "OK", .Location = New Point(130, 165), .DialogResult = DialogResult.OK}
        Dim bAnnuler As New Button With {.Text = "Annuler", .Location = New Point(225, 165), .DialogResult = DialogResult.Cancel}
        Text = "Connexion de lecture"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(315, 200)
        StartPosition = FormStartPosition.CenterScreen
        AcceptButton = bOk
        CancelButton = bAnnuler
        Controls.AddRange(New Control() {cReadingActive, bOk, bAnnuler})
        ' Rows are placed 28 px apart, from top 45 to 129, which keeps them above the buttons at
        ' 165.
        AddRow("Serveur", tSQLServer2, 45)
        AddRow("Port", tPort, 73)
        AddRow("Login", tSQLLogin2, 101)
        AddRow("Mot de passe", tSQLPassword2, 129)
    End Sub

    ''' <summary>
    ''' The label sits 3 px lower than its box so the texts line up. Boxes start at x 130 and are
    ''' 170 wide, ending at 300 inside the 315 px client width.
    ''' </summary>
    Private Sub AddRow(ByVal pLibelle As String, ByVal pZone As TextBox, ByVal pTop As Integer)
        pZone.Location = New Point(130, pTop)
        pZone.Width = 170
        Controls.AddRange(New Control() {New Label With {.Text = pLibelle, .Location = New Point(12, pTop + 3), .AutoSize = True}, pZone})
    End Sub
End Class
