''' <summary>
''' Affecte Val à un EditText (ou à la cellule ColUID / RowUID d'une matrice) depuis un thread séparé,
''' après DelayBeforeSet millisecondes
''' </summary>
Public Class clsAsynchronous
    Public FormUID, ItemUID, ColUID, Val As String
    Public RowUID As Integer
    Public DelayBeforeSet As Long

    Public Sub SetVal()
        Try
            If DelayBeforeSet > 0 Then Threading.Thread.Sleep(DelayBeforeSet)
            Dim oTxt As Object = SBOTools.SBOforms.Item(FormUID).Items.Item(ItemUID).Specific
            If ColUID <> "" Then oTxt = oTxt.Columns.Item(ColUID).Cells.Item(RowUID).Specific
            oTxt.Value = Val
        Catch ex As Exception
            SBOTools.StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
End Class
