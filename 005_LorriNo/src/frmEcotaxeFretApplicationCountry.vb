''' <summary>
''' Pays d'application des frais d'ecotaxe (table OPT1_ECOTAXEP) : un frais ne s'applique qu'aux documents livrés dans ses pays
''' </summary>
Public Class frmEcotaxeFretApplicationCountry
    Inherits Form

    ''' <summary>
    ''' Fill puts KeyValuePair(Of String, String) items in each list; DisplayMember "Value" shows
    ''' the "code - name" text while Key keeps the bare code used by Ajouter and Supprimer.
    ''' </summary>
    Public cbFret As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "Value", .Location = New Point(12, 12), .Width = 200}
    Public cbPays As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "Value", .Location = New Point(220, 12), .Width = 150}
    Public lbLignes As New ListBox With {.DisplayMember = "Value", .Location = New Point(12, 45), .Size = New Size(358, 200)}
    Public bAjouter As New Button With {.Text = "Ajouter", .Location = New Point(380, 11), .Width = 80}
    Public bSupprimer As New Button With {.Text = "Supprimer", .Location = New Point(380, 45), .Width = 80}
    Private ADOcn As ADODB.Connection
    ''' <summary>
    ''' Rows are sorted by freight and then by country (columns 2 and 3); the row Code in column 0
    ''' becomes the item Key that Supprimer deletes by.
    ''' </summary>
    Private Const Lignes As String = "SELECT ""Code"", ""U_FretSAP"", ""U_Pays"" FROM ""@OPT1_ECOTAXEP"" ORDER BY 2, 3"

    ''' <summary>
    ''' The three lists are filled here, so the connection must already be open; it is kept for
    ''' every later refresh.
    ''' </summary>
    Public Sub New(ByRef pADOcn As ADODB.Connection)
        ADOcn = pADOcn
        Dim bFermer As New Button With {.Text = "Fermer", .Location = New Point(380, 222), .Width = 80, .DialogResult = DialogResult.Cancel}
        ' ExpnsCode is selected twice: first as the key and then as the start of the shown text.
        ' For example, key "3" is shown as "3 - Transport".
        Fill(cbFret.Items, "SELECT ""ExpnsCode"", ""ExpnsCode"", ""ExpnsName"" FROM OEXD ORDER BY 1")
        Fill(cbPays.Items, "SELECT ""Code"", ""Code"", ""Name"" FROM OCRY ORDER BY 1")
        Fill(lbLignes.Items, Lignes)
        AddHandler bAjouter.Click, AddressOf Ajouter
        AddHandler bSupprimer.Click, AddressOf Supprimer
        Text = "Ecotaxe : pays d'application des frais"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(472, 257)
        StartPosition = FormStartPosition.CenterScreen
        CancelButton = bFermer
        Controls.AddRange(New Control() {cbFret, cbPays, lbLignes, bAjouter, bSupprimer, bFermer})
    End Sub

    ''' <summary>
    ''' Clears pItems first, so each call fully rebuilds the list. Column 0 becomes the Key, and
    ''' columns 1 and 2 joined by " - " become the Value.
    ''' </summary>
    Private Sub Fill(ByVal pItems As IList, ByVal pSQL As String)
        pItems.Clear()
        Dim oRS As ADODB.Recordset = ADOcn.Execute(pSQL)
        While Not oRS.EOF
            pItems.Add(New KeyValuePair(Of String, String)(oRS.Fields(0).Value.ToString, oRS.Fields(1).Value & " - " & oRS.Fields(2).Value))
            oRS.MoveNext()
        End While
        oRS.Close()
    End Sub

    ''' <summary>
    ''' A row's Code and Name are "&lt;freight&gt;_&lt;country&gt;", so freight 3 with country FR
    ''' gives "3_FR". A pair that is already stored yields the same Code, Add then returns non-zero,
    ''' and the DI error text is shown.
    ''' </summary>
    Private Sub Ajouter()
        If cbFret.SelectedItem Is Nothing OrElse cbPays.SelectedItem Is Nothing Then Return
        Dim oTable As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("OPT1_ECOTAXEP")
        ' SelectedItem is typed Object, so .Key is resolved late-bound at run time.
        oTable.Code = cbFret.SelectedItem.Key & "_" & cbPays.SelectedItem.Key
        oTable.Name = oTable.Code
        ' U_FretSAP holds the expense code as an integer, so the text key is converted with CInt.
        oTable.UserFields.Fields.Item("U_FretSAP").Value = CInt(cbFret.SelectedItem.Key)
        oTable.UserFields.Fields.Item("U_Pays").Value = cbPays.SelectedItem.Key
        If oTable.Add <> 0 Then MsgBox(SBOcomp.GetLastErrorDescription, MsgBoxStyle.Exclamation)
        ' The list is reloaded whether or not Add succeeded.
        Fill(lbLignes.Items, Lignes)
    End Sub

    Private Sub Supprimer()
        If lbLignes.SelectedItem Is Nothing Then Return
        Dim oTable As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("OPT1_ECOTAXEP")
        ' If GetByKey no longer finds the Code, nothing is removed and the list is simply
        ' refreshed.
        If oTable.GetByKey(lbLignes.SelectedItem.Key) Then oTable.Remove()
        Fill(lbLignes.Items, Lignes)
    End Sub
End Class
