''' <summary>
''' Choix du mode de gestion de l'ecotaxe à installer ; ReturnValue = None si l'utilisateur annule
''' </summary>
Public Class frmEcotaxePromptManagement
    Inherits Form

    ''' <summary>
    ''' Stays None unless OK is clicked, so Annuler, Escape or the close box all leave None.
    ''' </summary>
    Public ReturnValue As clsEcotaxe.en_EcotaxeManagement = clsEcotaxe.en_EcotaxeManagement.None
    Public rbUDT As New RadioButton With {.Text = "DEEE / SORECOP (tables utilisateur)", .Location = New Point(24, 40), .AutoSize = True}
    ''' <summary>
    ''' UDO mode is preselected; the two radio buttons share one container, so only one can be
    ''' checked.
    ''' </summary>
    Public rbUDO As New RadioButton With {.Text = "Ecotaxe (objet utilisateur)", .Location = New Point(24, 65), .AutoSize = True, .Checked = True}
    Public bOk As New Button With {.Text = "OK", .Location = New Point(200, 100), .DialogResult = DialogResult.OK}

    Public Sub New(ByVal pDBName As String)
        Dim bAnnuler As New Button With {.Text = "Annuler", .Location = New Point(285, 100), .DialogResult = DialogResult.Cancel}
        ' The Click handler sets ReturnValue before the button's DialogResult closes the form, so
        ' the value is ready once ShowDialog returns.
        AddHandler bOk.Click, Sub() ReturnValue = If(rbUDO.Checked, clsEcotaxe.en_EcotaxeManagement.Ecotaxe_UDO, clsEcotaxe.en_EcotaxeManagement.DEEE_SORECOP_UDT)
        Text = "Gestion de l'ecotaxe"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(372, 135)
        StartPosition = FormStartPosition.CenterScreen
        AcceptButton = bOk
        CancelButton = bAnnuler
        ' pDBName only appears in the label text.
        Controls.AddRange(New Control() {New Label With {.Text = "Mode de gestion de l'ecotaxe de la base " & pDBName & " :", .Location = New Point(12, 12), .AutoSize = True}, rbUDT, rbUDO, bOk, bAnnuler})
    End Sub
End Class
