Imports ObsaTix
Imports LorriNo.SBOTools
Imports IXVINOR_GeneralServiceSettings.SettingsDossiers

''' =====================================================================
''' <summary>
''' Objet Type Dossier associé à la table: "@IXVINOR_DOSSIERSTYPE"
''' </summary>
''' =====================================================================
Public Class clsDossierType

    ''' <summary>
    ''' Table name kept bare and double-quoted; the quoted form is the one to splice into SQL
    ''' text.
    ''' </summary>
    Const TableName As String = "@IXVINOR_DOSSIERSTYPE"
    Const TableNameForSQL As String = """@IXVINOR_DOSSIERSTYPE"""

End Class
