' Temporaire : ce que SBOTools appelle dans LicenseLib.vb et clsEcotaxe.vb, exclus de la compilation.
' À supprimer (avec le Compile Remove du .vbproj) quand ces deux fichiers seront compilés.
Partial Public Class clsEcotaxe
    Public Enum en_EcotaxeManagement As Integer
        None = 0
        DEEE_SORECOP_UDT = 1
        Ecotaxe_UDO = 2
    End Enum

    Public Shared Function CheckInstall(Optional ByVal pOverridesFMS As Boolean = False) As Boolean
        Throw New NotImplementedException("clsEcotaxe exclu de la compilation")
    End Function

    Public Shared Function PromptEcotaxeManagement(ByVal pDBName As String) As en_EcotaxeManagement
        Throw New NotImplementedException("clsEcotaxe exclu de la compilation")
    End Function

    Public Shared Function GetEcotaxeManagementInCompany(ByRef pComp As SAPbobsCOM.Company) As en_EcotaxeManagement
        Throw New NotImplementedException("clsEcotaxe exclu de la compilation")
    End Function
End Class

