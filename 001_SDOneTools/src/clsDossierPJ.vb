' Computes the next numeric Code for "@IXVINOR_DOSSIER_PJ": the highest Code plus one, or 0 when
' GetSelect returns empty.
Imports LorriNo.SBOTools
Imports ObsaTix.Objets

Public Class clsDossierPJ

    Const TableName As String = "@IXVINOR_DOSSIER_PJ"
    Const TableNameForSQL As String = """@IXVINOR_DOSSIER_PJ"""

    Public Shared Function GetNextCode() As Integer

        Dim maxcode As String = GetSelect($"SELECT MAX(CAST(""Code"" AS INTEGER)) FROM ""@IXVINOR_DOSSIER_PJ""")

        If maxcode = "" Then Return 0

        Return CInt(maxcode) + 1

    End Function

End Class
