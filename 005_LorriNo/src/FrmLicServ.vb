''' <summary>Fenêtre de licence d'un service : activation par numéro, import d'un fichier, demandes au serveur de licences.</summary>
Friend Class FrmLicServ
    Inherits Form
    Private ReadOnly lInfos As New Label With {.Name = "lInfos", .AutoSize = True, .Location = New Point(10, 10)}
    Private ReadOnly lMessage As New Label With {.Name = "lMessage", .AutoSize = True, .Location = New Point(10, 260), .ForeColor = Color.DarkRed}
    ''' <summary>
    ''' The text boxes are ReadOnly fields, so they can only be assigned in the constructor, which
    ''' does it through Champ.
    ''' </summary>
    Private ReadOnly tLicNumber, tLicFile, tInstallNr, tEMail As TextBox
    ''' <summary>
    ''' WithEvents is what lets the Handles clauses below take effect once the constructor assigns
    ''' the buttons.
    ''' </summary>
    Private WithEvents bActiver, bParcourir, bImporter, bDemande, bDemo As Button

    Public Sub New()
        Text = "Licence " & LicenseLib.AppName
        ClientSize = New Size(460, 290)
        FormBorderStyle = FormBorderStyle.FixedDialog : MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ' Only the two status labels are added here. Champ and Bouton add every other control as
        ' they create it.
        Controls.AddRange({lInfos, lMessage})
        tLicNumber = Champ("tLicNumber", "N° de licence", 100, 200)
        bActiver = Bouton("bActiver", "Activer", 345, 100, 100)
        tLicFile = Champ("tLicFile", "Fichier de licence", 130, 170)
        bParcourir = Bouton("bParcourir", "...", 310, 130, 30)
        bImporter = Bouton("bImporter", "Importer", 345, 130, 100)
        tInstallNr = Champ("tInstallNr", "N° d'installation", 170, 200)
        tEMail = Champ("tEMail", "E-mail", 200, 200)
        bDemande = Bouton("bDemande", "Demander", 345, 200, 100)
        bDemo = Bouton("bDemo", "Démo", 345, 228, 100)
    End Sub

    Private Function Champ(pName As String, pLibelle As String, y As Integer, w As Integer) As TextBox
        ' The caption label sits 3 pixels lower than the box so the two line up. Both are added to
        ' the form and the box is returned for the caller to keep.
        Dim t As New TextBox With {.Name = pName, .Location = New Point(135, y), .Width = w}
        Controls.AddRange({New Label With {.Text = pLibelle, .Location = New Point(10, y + 3), .AutoSize = True}, t})
        Return t
    End Function

    Private Function Bouton(pName As String, pLibelle As String, x As Integer, y As Integer, w As Integer) As Button
        Dim b As New Button With {.Name = pName, .Text = pLibelle, .Location = New Point(x, y), .Width = w}
        Controls.Add(b)
        Return b
    End Function

    ''' <summary>
    ''' LicenseLib.Statut indexes an array of 8 texts, so it must be 0 to 7. For example, 3 shows
    ''' "Licence expirée" and 7 shows "-".
    ''' </summary>
    Public Sub FrmLicServ_Refresh()
        lInfos.Text = "N° d'installation : " & LicenseLib.InstallNr & vbCrLf & "Utilisateurs : " & LicenseLib.NbUsers & vbCrLf &
            "Expiration : " & Format(LicenseLib.ExpirationDate, "dd/MM/yyyy") & vbCrLf & "Statut : " &
            {"Valide", "Licence corrompue", "Licence absente", "Licence expirée", "L'utilisateur n'a pas de licence",
             "Numéro d'installation incorrect", "Licence affectée à trop d'utilisateurs", "-"}(LicenseLib.Statut)
    End Sub

    ''' <summary>Exécute l'action puis rafraîchit ; une erreur s'affiche dans la fenêtre.</summary>
    Private Sub Executer(pAction As Action)
        ' The message is cleared before the action runs, not after. So a text the action sets
        ' itself, as bDemande does, is still shown after the refresh.
        lMessage.Text = ""
        Try
            pAction()
            ' The refresh only runs when the action succeeds. On an exception the information
            ' block keeps its old values and the error text goes into lMessage.
            FrmLicServ_Refresh()
        Catch ex As Exception
            lMessage.Text = ex.Message
        End Try
    End Sub

    Private Sub bActiver_Click(sender As Object, e As EventArgs) Handles bActiver.Click
        Executer(Sub()
                     ' Only a length under 32 is rejected. Longer numbers are passed on unchanged.
                     If tLicNumber.Text.Length < 32 Then Throw New Exception("Numéro de licence invalide")
                     LicenseLib.HttpGetLicense(tLicNumber.Text)
                     LicenseLib.VerifieImport()
                 End Sub)
    End Sub

    Private Sub bParcourir_Click(sender As Object, e As EventArgs) Handles bParcourir.Click
        Using Dlg As New OpenFileDialog With {.Title = "Sélectionner le fichier de licence"}
            ' The path is copied only on OK, so cancelling keeps the previous text.
            If Dlg.ShowDialog(Me) = DialogResult.OK Then tLicFile.Text = Dlg.FileName
        End Using
    End Sub

    Private Sub bImporter_Click(sender As Object, e As EventArgs) Handles bImporter.Click
        Executer(Sub()
                     ' The whole file is read as text and passed to ImporteLicence. VerifieImport
                     ' then runs only if the import did not throw.
                     LicenseLib.ImporteLicence(ObsaTix.Objets.FileRead(tLicFile.Text, False, True, Nothing, True))
                     LicenseLib.VerifieImport()
                 End Sub)
    End Sub

    ''' <summary>
    ''' Both buttons share this handler. sender Is bDemo passes True for Démo and False for
    ''' Demander.
    ''' </summary>
    Private Sub bDemande_Click(sender As Object, e As EventArgs) Handles bDemande.Click, bDemo.Click
        Executer(Sub()
                     If Not (tEMail.Text.Contains("@") And tEMail.Text.Contains(".")) Then Throw New Exception("Adresse email incorrecte.")
                     lMessage.Text = If(LicenseLib.SndServiceDemande(tEMail.Text, tInstallNr.Text, sender Is bDemo), "Demande envoyée.", "Une erreur s'est produite lors de la demande.")
                 End Sub)
    End Sub
End Class
