' Stand-in for ADO (ADODB): Connection, Recordset and Fields over the company's SQLite file <Data Source>/<Initial Catalog>.db.
Imports Mono.Data.Sqlite
Imports System.Text.RegularExpressions

Public Enum CursorLocationEnum
    adUseClient = 3
End Enum

Public Class Connection
    Public ConnectionString As String
    Public CursorLocation As CursorLocationEnum
    Friend Db As SqliteConnection

    Public Sub Open()
        Dim b As New Data.Common.DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
        ' User ID and Password are parsed from the connection string but never used, whereas ADO
        ' passes them to the provider to sign in.
        Db = New SqliteConnection("Data Source=" & IO.Path.Combine(b("Data Source"), b("Initial Catalog") & ".db"))
        Db.Open()
    End Sub

    Public Function Execute(sql As String) As Recordset
        Execute = New Recordset
        Execute.Open(sql, Me)
    End Function

    ' 1 (adStateOpen) while open, else 0 (adStateClosed).
    Public ReadOnly Property State As Integer
        Get
            Return If(Db IsNot Nothing AndAlso Db.State = Data.ConnectionState.Open, 1, 0)
        End Get
    End Property

    Public Sub Close()
        Db.Close()
    End Sub
End Class

' A command: the values of Parameters take the places of the "?" marks of CommandText, in order.
Public Class Command
    Public ActiveConnection As Connection
    Public CommandText As String

    Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Parameters As Object = Nothing, Optional Options As Integer = -1) As Recordset
        Using c As New SqliteCommand(CommandText, ActiveConnection.Db)
            For Each v In If(Parameters, New Object() {})
                c.Parameters.Add(New SqliteParameter With {.Value = v})
            Next
            RecordsAffected = c.ExecuteNonQuery()
        End Using
        ' Always an empty recordset, even for a SELECT; ADO's Command.Execute returns the rows of
        ' a row-returning command.
        Return New Recordset
    End Function
End Class

Public Class Recordset
    Public Source As String
    Public RecordCount As Integer
    Public ReadOnly Fields As New Fields(Me)
    Friend Names As New List(Of String), Rows As New List(Of Object()), Pos As Integer

    ' SQLite lacks TOP and reads ISNULL as an operator: TOP n becomes LIMIT n, ISNULL(a, b) runs as IFNULL(a, b).
    Public Sub Open(sql As String, cn As Connection)
        Source = sql
        sql = Regex.Replace(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?);?\s*$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        Close()
        Using c As New SqliteCommand(sql, cn.Db), r = c.ExecuteReader()
            For i = 0 To r.FieldCount - 1
                Names.Add(r.GetName(i))
            Next
            While r.Read()
                Dim v(r.FieldCount - 1) As Object
                r.GetValues(v)
                Rows.Add(v)
            End While
            While r.NextResult()
            End While
        End Using
        RecordCount = If(cn.CursorLocation = CursorLocationEnum.adUseClient, Rows.Count, -1)
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return Pos >= Rows.Count
        End Get
    End Property

    Public Sub MoveNext()
        Pos += 1
    End Sub

    Public Sub Close()
        Names.Clear()
        Rows.Clear()
        Pos = 0
    End Sub
End Class

Public Class Fields
    Private ReadOnly Rs As Recordset

    Friend Sub New(rs As Recordset)
        Me.Rs = rs
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Rs.Names.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Object) As Field
        Get
            ' An unknown name gives index -1, so the error comes only when Value is read; ADO
            ' raises it at this lookup.
            If TypeOf index Is String Then index = Rs.Names.FindIndex(Function(n) String.Equals(n, index, StringComparison.OrdinalIgnoreCase))
            Return New Field With {.Rs = Rs, .I = index}
        End Get
    End Property
End Class

Public Class Field
    Friend Rs As Recordset, I As Integer

    Public ReadOnly Property Value As Object
        Get
            Return Rs.Rows(Rs.Pos)(I)
        End Get
    End Property
End Class
