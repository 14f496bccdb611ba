''' <summary>
''' Liste des tables, index et champs à créer ; Result = Ok si l'utilisateur accepte la modification de la base
''' </summary>
Public Class frmConfirmeMetaData
    Inherits Form

    ''' <summary>
    ''' Public so the caller can fill the list before showing the dialog; the constructor only adds
    ''' its two columns, Type (80 px) and Elément (355 px).
    ''' </summary>
    Public lvElts As New ListView With {.View = View.Details, .FullRowSelect = True, .Location = New Point(12, 35), .Size = New Size(460, 250)}

    Public Sub New()
        ' Both buttons carry a DialogResult, so clicking either one closes the modal dialog and
        ' sets DialogResult without a Click handler.
        Dim bOk As New Button With {.Text = "Modifier la base", .Location = New Point(250, 295), .Width = 120, .DialogResult = DialogResult.OK}
        Dim bAnnuler As New Button With {.Text = "Annuler", .Location = New Point(380, 295), .Width = 92, .DialogResult = DialogResult.Cancel}
        Text = "Modification de la structure de la base"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(484, 330)
        StartPosition = FormStartPosition.CenterScreen
        AcceptButton = bOk
        CancelButton = bAnnuler
        lvElts.Columns.Add("Type", 80)
        lvElts.Columns.Add("Elément", 355)
        Controls.AddRange(New Control() {New Label With {.Text = "Les éléments suivants vont être créés dans la base de données :", .Location = New Point(12, 12), .AutoSize = True}, lvElts, bOk, bAnnuler})
    End Sub

    Public ReadOnly Property Result As MsgBoxResult
        Get
            ' Only OK gives Ok; Annuler, Escape or the window's close box all end up as Cancel.
            Return If(DialogResult = DialogResult.OK, MsgBoxResult.Ok, MsgBoxResult.Cancel)
        End Get
    End Property
End Class
