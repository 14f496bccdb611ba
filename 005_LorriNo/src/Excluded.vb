' Temporaire : ce que SBOTools appelle dans LicenseLib.vb et clsEcotaxe.vb, exclus de la compilation.
' À supprimer (avec le Compile Remove du .vbproj) quand ces deux fichiers seront compilés.
Partial Public Class LicenseLib
    Public Shared Sub FrmLicense_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Throw New NotImplementedException("LicenseLib exclu de la compilation")
    End Sub
End Class
