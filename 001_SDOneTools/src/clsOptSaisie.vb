' Represents one entry-option row, made of a field id, a description and a displayed flag. The
' constructor fills the fields, DeleteAll empties the whole entry-option table, and InsertToDB
' appends one row per instance.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports ObsaTix
Public Class clsOptSaisie

#Region "Table Definition"
    Private Const TableName As String = "@IXVINOR_OPTSAISIE"
    Private Const TableNameForSQL As String = """@IXVINOR_OPTSAISIE"""

#End Region

    ''' <summary>
    ''' Set by the constructor but not written by InsertToDB, which generates the row's Code itself.
    ''' </summary>
    Public Code As String
    Public FieldID As String
    Public Description As String
    Public IsDisplayed As Boolean

    Public Sub New(ByVal pCode As String, ByVal pFieldID As String, ByVal pDescription As String, ByVal pIsDisplayed As Boolean)
        Me.Code = pCode
        Me.FieldID = pFieldID
        Me.Description = pDescription
        Me.IsDisplayed = pIsDisplayed

    End Sub

    ''' <summary>
    ''' Numbers the new row as the highest numeric Code plus one, or 0 on an empty table, and uses
    ''' that value for both Code and Name. For example, codes 0 and 4 give 5. IsDisplayed is stored
    ''' as 'Y' or 'N'.
    ''' </summary>
    Public Sub InsertToDB()
        ADOcnSBO.Execute("INSERT INTO " & TableNameForSQL & "(""Code"", ""Name"", ""U_FieldId"", ""U_Description"", ""U_IsDisplayed"") " & _
                        " SELECT CAST(COALESCE(MAX(CAST(""Code"" AS INTEGER) + 1), 0) AS VARCHAR(8))," & _
                                " CAST(COALESCE(MAX(CAST(""Code"" AS INTEGER) + 1), 0) AS VARCHAR(8))," & _
                                " '" & StrClean(Me.FieldID) & "', " & _
                                "'" & StrClean(Me.Description) & "', " & _
                                "'" & IIf(IsDisplayed, "Y", "N") & "'" & _
                        " FROM " & TableNameForSQL)
    End Sub

    ''' <summary>
    ''' Deletes every row, since the statement has no filter.
    ''' </summary>
    Public Shared Sub DeleteAll()
        ADOcnSBO.Execute("DELETE FROM " & TableNameForSQL)
    End Sub


End Class
