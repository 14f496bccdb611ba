''' <summary>
''' Demande un identifiant et un mot de passe (login SQL par défaut)
''' </summary>
Public Class AskSqlCon
    Inherits Form

    ''' <summary>
    ''' The controls are public, so callers can reach them directly as well as through the Login and
    ''' Pass properties.
    ''' </summary>
    Public LabLog As New Label With {.Text = "Login SQL", .Location = New Point(12, 15), .AutoSize = True}
    Public LabPass As New Label With {.Text = "Mot de passe", .Location = New Point(12, 45), .AutoSize = True}
    Public tSQLLogin As New TextBox With {.Location = New Point(130, 12), .Width = 170}
    ''' <summary>
    ''' UseSystemPasswordChar masks the typed password with the system password character.
    ''' </summary>
    Public tSqlPass As New TextBox With {.Location = New Point(130, 42), .Width = 170, .UseSystemPasswordChar = True}

    Public Sub New()
        ' Each button carries a DialogResult, so a click closes the form when it is shown with
        ' ShowDialog and returns OK or Cancel without any click handler.
        Dim bOk As New Button With {.Text = "OK", .Location = New Point(130, 75), .DialogResult = DialogResult.OK}
        Dim bAnnuler As New Button With {.Text = "Annuler", .Location = New Point(225, 75), .DialogResult = DialogResult.Cancel}
        Text = "Connexion SQL"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(315, 110)
        StartPosition = FormStartPosition.CenterScreen
        ' Enter triggers OK and Escape triggers Annuler.
        AcceptButton = bOk
        CancelButton = bAnnuler
        Controls.AddRange(New Control() {LabLog, LabPass, tSQLLogin, tSqlPass, bOk, bAnnuler})
    End Sub

    ''' <summary>
    ''' Login has no copy of its own. It reads and writes the text box, so setting it before
    ''' ShowDialog pre-fills the field.
    ''' </summary>
    Public Property Login As String
        Get
            Return tSQLLogin.Text
        End Get
        Set(value As String)
            tSQLLogin.Text = value
        End Set
    End Property

    Public Property Pass As String
        Get
            Return tSqlPass.Text
        End Get
        Set(value As String)
            tSqlPass.Text = value
        End Set
    End Property
End Class
