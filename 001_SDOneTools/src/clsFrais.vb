' Holds one fee line for a file (dossier) and writes it to the fee user table, or deletes all the
' fee lines of a file. The caller sets the public fields, then InsertInDB sends a single INSERT …
' SELECT through the shared ADO connection.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports ObsaTix


Public Class clsFrais

#Region "Table Definition"
    Private Const TableName As String = "@IXVINOR_FRAIS"
    Private Const TableNameForSQL As String = """@IXVINOR_FRAIS"""

#End Region

    Public Dossier As String = ""
    Public DateFrais As Date = Now()
    Public Type As String = ""
    Public Descriptif As String = ""
    Public Prix As Double = 0

    ''' <summary>
    ''' Code and Name are computed inside the same statement as the highest numeric Code plus one,
    ''' or 0 when the table is empty. For example, existing codes 3 and 7 give 8. Every existing
    ''' Code must cast to INTEGER or the insert fails.
    ''' </summary>
    Public Sub InsertInDB()
        ADOcnSBO.Execute("INSERT INTO " & TableNameForSQL & "(""Code"", ""Name"", ""U_Dossier"", ""U_Date"", " & _
                                        """U_Type"", ""U_Descriptif"", ""U_Prix"") " & _
                        " SELECT CAST(COALESCE(MAX(CAST(""Code"" AS INTEGER) + 1), 0) AS VARCHAR(8))," & _
                                " CAST(COALESCE(MAX(CAST(""Code"" AS INTEGER) + 1), 0) AS VARCHAR(10)), " & _
                                " '" & StrClean(Me.Dossier) & "', '" & Date2SQL(Me.DateFrais) & "', '" & StrClean(Me.Type) & "', '" & StrClean(Me.Descriptif) & "', " & ValClean(Me.Prix, , True) & _
                        " FROM " & TableNameForSQL)
    End Sub

    ''' <summary>
    ''' Removes every fee row whose U_Dossier equals the given code. When nothing matches, nothing
    ''' is deleted.
    ''' </summary>
    Public Shared Sub DeleteForDossier(ByVal pDossierCode As String)
        ADOcnSBO.Execute("DELETE FROM " & TableNameForSQL & " WHERE ""U_Dossier"" = '" & StrClean(pDossierCode) & "'")
    End Sub
End Class
