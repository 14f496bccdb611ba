' Stand-in for the SAP Business One DI API (SAPbobsCOM): Recordset, Fields and Field over the
' SQLite company file. SQL runs as written, except "SELECT TOP n ..." which runs as "... LIMIT n",
' and ISNULL(a, b), which SQLite cannot parse as a call (ISNULL is one of its keywords), runs as IFNULL(a, b).
Imports System.Text.RegularExpressions

Public Interface IRecordset
    Sub DoQuery(QueryStr As String)
    ReadOnly Property EoF As Boolean
    ReadOnly Property RecordCount As Integer
    ReadOnly Property Fields As Fields
    Sub MoveFirst()
    Sub MoveNext()
    Function GetAsXML() As String
End Interface

Public Class Recordset
    Inherits Obj
    Implements IRecordset

    Friend Comp As Company
    Friend Names As New List(Of String), Types As New List(Of BoFieldTypes), Tables As New List(Of String)
    Friend Rows As New List(Of Object())
    Friend Pos As Integer
    Private ReadOnly _Fields As New Fields(Me)

    Public Sub DoQuery(QueryStr As String) Implements IRecordset.DoQuery
        Query(QueryStr)
    End Sub

    Friend Sub Query(QueryStr As String, ParamArray args() As Object)
        Dim m = Regex.Match(QueryStr, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?)[\s;]*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then QueryStr = "SELECT " & m.Groups(2).Value & " LIMIT " & m.Groups(1).Value
        QueryStr = Regex.Replace(QueryStr, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        Names.Clear() : Types.Clear() : Tables.Clear() : Rows.Clear() : Pos = 0
        Using c = Comp.Cmd(QueryStr, args), r = c.ExecuteReader
            Dim st As DataTable = Nothing
            Try
                st = r.GetSchemaTable
            Catch
            End Try
            For i = 0 To r.FieldCount - 1
                Names.Add(r.GetName(i))
                Tables.Add(If(st Is Nothing, "", st.Rows(i)("BaseTableName").ToString))
                Types.Add(FieldType(r.GetDataTypeName(i), r.GetFieldType(i)))
            Next
            While r.Read
                Dim v(r.FieldCount - 1) As Object
                r.GetValues(v)
                For i = 0 To v.Length - 1
                    v(i) = Norm(v(i))
                    If TypeOf v(i) Is String AndAlso Types(i) = BoFieldTypes.db_Date AndAlso IsDate(v(i)) Then v(i) = CDate(v(i))
                Next
                Rows.Add(v)
            End While
        End Using
    End Sub

    Friend Shared Function FieldType(decl As String, t As Type) As BoFieldTypes
        decl = If(decl, "").ToUpper
        If decl.Contains("DATE") OrElse decl.Contains("TIME") OrElse t Is GetType(Date) Then Return BoFieldTypes.db_Date
        If decl.Contains("INT") OrElse (decl = "" AndAlso (t Is GetType(Long) OrElse t Is GetType(Integer))) Then Return BoFieldTypes.db_Numeric
        If decl.Contains("REAL") OrElse decl.Contains("DOUB") OrElse decl.Contains("FLOA") OrElse decl.Contains("NUM") OrElse decl.Contains("DEC") OrElse (decl = "" AndAlso t Is GetType(Double)) Then Return BoFieldTypes.db_Float
        If decl.Contains("TEXT") Then Return BoFieldTypes.db_Memo
        Return BoFieldTypes.db_Alpha
    End Function

    Public ReadOnly Property EoF As Boolean Implements IRecordset.EoF
        Get
            Return Pos >= Rows.Count
        End Get
    End Property

    Public ReadOnly Property RecordCount As Integer Implements IRecordset.RecordCount
        Get
            Return Rows.Count
        End Get
    End Property

    Public ReadOnly Property Fields As Fields Implements IRecordset.Fields
        Get
            Return _Fields
        End Get
    End Property

    Public Sub MoveFirst() Implements IRecordset.MoveFirst
        Pos = 0
    End Sub

    Public Sub MoveNext() Implements IRecordset.MoveNext
        If Pos < Rows.Count Then Pos += 1
    End Sub

    Public Function GetAsXML() As String Implements IRecordset.GetAsXML
        Dim x As New Xml.Linq.XElement("Recordset", New Xml.Linq.XElement("Columns", Names.Select(Function(n) New Xml.Linq.XElement(n))))
        Dim rs As New Xml.Linq.XElement("Rows")
        For Each r In Rows
            rs.Add(New Xml.Linq.XElement("Row", Names.Select(Function(n, i) New Xml.Linq.XElement(n, Str(r(i))))))
        Next
        x.Add(rs)
        Return x.ToString.Replace(" />", "/>")
    End Function

    ''' <summary>Integers as Integer when they fit, decimals as Double, NULL as Nothing.</summary>
    Friend Shared Function Norm(v As Object) As Object
        If TypeOf v Is DBNull Then Return Nothing
        If TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue Then Return CInt(v)
        If TypeOf v Is Decimal Then Return CDbl(v)
        Return v
    End Function

    Friend Shared Function Str(v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyyMMdd")
        If TypeOf v Is Double Then Return CDbl(v).ToString(Globalization.CultureInfo.InvariantCulture)
        Return v.ToString
    End Function
End Class

Public Interface IFields
    ReadOnly Property Count As Integer
    Function Item(Index As Object) As Field
    Default ReadOnly Property Fld(Index As Object) As Field
End Interface

''' <summary>The columns of a recordset, or the user fields of a business object.</summary>
Public Class Fields
    Inherits Obj
    Implements IFields, IEnumerable

    Friend Rs As Recordset
    Friend Owner As BO

    Friend Sub New(rs As Recordset)
        Me.Rs = rs
    End Sub

    Friend Sub New(owner As BO)
        Me.Owner = owner
    End Sub

    Private ReadOnly Property Names As List(Of String)
        Get
            Return If(Rs IsNot Nothing, Rs.Names, Owner.UdfNames)
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements IFields.Count
        Get
            Return Names.Count
        End Get
    End Property

    Public Function Item(Index As Object) As Field Implements IFields.Item
        Dim i As Integer
        If TypeOf Index Is String Then
            i = Names.FindIndex(Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase))
        Else
            i = CInt(Index)
        End If
        If i < 0 OrElse i >= Names.Count Then Throw New IndexOutOfRangeException("Field not found: " & Index.ToString)
        Return New Field With {.Owner = Me, .Index = i}
    End Function

    Default Public ReadOnly Property Fld(Index As Object) As Field Implements IFields.Fld
        Get
            Return Item(Index)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Enumerable.Range(0, Count).Select(Function(i) Item(i)).GetEnumerator
    End Function
End Class

Public Interface IField
    ReadOnly Property Name As String
    ReadOnly Property Type As BoFieldTypes
    ReadOnly Property LinkedTable As String
    ReadOnly Property DefaultValue As Object
    Property Value As Object
    Function IsNull() As BoYesNoEnum
End Interface

Public Class Field
    Inherits Obj
    Implements IField

    Friend Owner As Fields
    Friend Index As Integer

    Public ReadOnly Property Name As String Implements IField.Name
        Get
            Return If(Owner.Rs IsNot Nothing, Owner.Rs.Names(Index), Owner.Owner.UdfNames(Index))
        End Get
    End Property

    Public ReadOnly Property Type As BoFieldTypes Implements IField.Type
        Get
            Return If(Owner.Rs IsNot Nothing, Owner.Rs.Types(Index), Owner.Owner.UdfTypes(Index))
        End Get
    End Property

    Public ReadOnly Property LinkedTable As String Implements IField.LinkedTable
        Get
            ' For the user fields of a business object this stub always gives an empty string,
            ' even when the field links a table. In the DI API, LinkedTable names the table that
            ' the user field is linked to.
            Return If(Owner.Rs IsNot Nothing, Owner.Rs.Tables(Index), "")
        End Get
    End Property

    Public ReadOnly Property DefaultValue As Object Implements IField.DefaultValue
        Get
            Return If(Owner.Rs IsNot Nothing, "", Owner.Owner.UdfDefaults(Index))
        End Get
    End Property

    Private ReadOnly Property Raw As Object
        Get
            If Owner.Rs Is Nothing Then
                Dim v As Object = Nothing
                Return If(Owner.Owner.Udf.TryGetValue(Name, v), v, Nothing)
            End If
            Dim rs = Owner.Rs
            Return If(rs.Pos < rs.Rows.Count, rs.Rows(rs.Pos)(Index), Nothing)
        End Get
    End Property

    ''' <summary>Null values read as the empty value of the field type.</summary>
    Public Property Value As Object Implements IField.Value
        Get
            Dim v = Raw
            If v IsNot Nothing AndAlso Not TypeOf v Is DBNull Then Return v
            Select Case Type
                Case BoFieldTypes.db_Numeric : Return 0
                Case BoFieldTypes.db_Float : Return 0.0
                Case BoFieldTypes.db_Date : Return New Date(1899, 12, 30)
                Case Else : Return ""
            End Select
        End Get
        Set(v As Object)
            If Owner.Rs IsNot Nothing Then Throw New NotSupportedException("Recordset fields are read-only")
            Owner.Owner.Udf(Name) = v
        End Set
    End Property

    Public Function IsNull() As BoYesNoEnum Implements IField.IsNull
        Return If(Raw Is Nothing OrElse TypeOf Raw Is DBNull, BoYesNoEnum.tYES, BoYesNoEnum.tNO)
    End Function
End Class
