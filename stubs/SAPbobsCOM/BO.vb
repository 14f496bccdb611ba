' Stand-in for the SAP Business One DI API (SAPbobsCOM): what the business objects share.
' An object's fields are the properties its interface I<Name> declares. They are written to and
' read from XML by name (BOM/BO/<Name>/row) and, for objects kept in a table of the company file,
' to and from the columns of the same name (or the one Map gives), plus the U_ user fields.
Imports System.Reflection
Imports System.Xml.Linq

Public MustInherit Class BO
    Inherits Obj

    Friend Comp As Company
    Friend ObjType As Integer
    Friend Tbl As String = ""
    Friend Keys As String() = {}
    Friend AutoKey As Boolean
    Friend Link As String = ""
    ''' <summary>Lines: the table's line number column, kept as read; new lines get the next number.</summary>
    Friend LineCol As String = ""
    Friend Map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend Udf As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Friend UdfNames As New List(Of String), UdfTypes As New List(Of BoFieldTypes), UdfDefaults As New List(Of String)

    ''' <summary>Property to column names, as "Prop=Column,Prop2=Column2".</summary>
    Protected Sub Cols(spec As String)
        For Each p In spec.Split(","c)
            Map(p.Split("="c)(0)) = p.Split("="c)(1)
        Next
    End Sub

    Friend Overridable Sub Init(c As Company, type As Integer)
        Comp = c
        ObjType = type
        If Tbl <> "" Then
            For Each r In c.Rows("SELECT AliasID, TypeID, Dflt FROM CUFD WHERE TableID=@p0 ORDER BY FieldID", Tbl)
                UdfNames.Add("U_" & r("AliasID"))
                UdfTypes.Add(Math.Max(0, "AMNDB".IndexOf(CStr(r("TypeID")))))
                UdfDefaults.Add(If(r("Dflt"), ""))
            Next
        End If
        For Each s In Subs()
            s.Init(c, type)
        Next
    End Sub

    Friend Function Iface() As Type
        Return Me.GetType.GetInterface("I" & Me.GetType.Name)
    End Function

    Friend Function Props() As IEnumerable(Of PropertyInfo)
        Return Iface.GetProperties.Where(Function(p) p.GetIndexParameters.Length = 0 AndAlso Not GetType(Obj).IsAssignableFrom(p.PropertyType) AndAlso p.Name <> "Count")
    End Function

    Friend Function Subs() As IEnumerable(Of BO)
        Return Iface.GetProperties.Where(Function(p) GetType(BO).IsAssignableFrom(p.PropertyType)).Select(Function(p) CType(p.GetValue(Me), BO))
    End Function

    Friend Function Col(p As PropertyInfo) As String
        Return If(Map.ContainsKey(p.Name), Map(p.Name), p.Name)
    End Function

    Friend Function KeyValue() As Object
        Return Iface.GetProperty(Keys(0)).GetValue(Me)
    End Function

    Friend Shared Function Conv(v As Object, t As Type) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso v = "" AndAlso t IsNot GetType(String)) Then
            Return If(t Is GetType(String), "", Activator.CreateInstance(t))
        End If
        If t.IsEnum AndAlso TypeOf v Is String AndAlso Not IsNumeric(v) Then Return If([Enum].IsDefined(t, v), [Enum].Parse(t, v), FromLetter(t, v))
        If t.IsEnum Then Return [Enum].ToObject(t, CInt(v))
        If t Is GetType(Date) AndAlso TypeOf v Is String Then
            Dim d As Date
            Return If(Date.TryParseExact(v, "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, d), d, CDate(v))
        End If
        Return Convert.ChangeType(v, t, Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Function UdfConv(name As String, v As Object) As Object
        Dim i = UdfNames.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        If i < 0 OrElse Not TypeOf v Is String Then Return Recordset.Norm(v)
        Return Conv(v, {GetType(String), GetType(String), GetType(Integer), GetType(Date), GetType(Double)}(UdfTypes(i)))
    End Function

    Friend Sub SetP(p As PropertyInfo, v As Object)
        v = Conv(v, p.PropertyType)
        If p.CanWrite Then
            p.SetValue(Me, v)
        Else
            Me.GetType.GetField("_" & p.Name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Me, v)
        End If
    End Sub

    ''' <summary>The values of the fields, with the user fields.</summary>
    Friend Function Snap() As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)(Udf, StringComparer.OrdinalIgnoreCase)
        For Each p In Props()
            d(p.Name) = p.GetValue(Me)
        Next
        Return d
    End Function

    Friend Sub Restore(d As Dictionary(Of String, Object), reset As Boolean)
        If reset Then Udf.Clear()
        For Each p In Props()
            If d.ContainsKey(p.Name) Then SetP(p, d(p.Name))
        Next
        For Each k In d.Keys.Where(Function(n) n.StartsWith("U_", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(n, LineCol, StringComparison.OrdinalIgnoreCase))
            Udf(k) = UdfConv(k, d(k))
        Next
    End Sub

    Friend Shared Function Row(r As Data.IDataRecord) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To r.FieldCount - 1
            d(r.GetName(i)) = Recordset.Norm(r.GetValue(i))
        Next
        Return d
    End Function

    ''' <summary>A table row as field values: columns renamed to the properties they hold.</summary>
    Friend Function FromCols(r As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        For Each p In Props()
            If Col(p) <> p.Name AndAlso r.ContainsKey(Col(p)) Then r(p.Name) = r(Col(p))
        Next
        Return r
    End Function

    ''' <summary>The column values of the fields the table has.</summary>
    Friend Function ToCols() As Dictionary(Of String, Object)
        Dim cols = Comp.Columns(Tbl)
        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each p In Props()
            If cols.Contains(Col(p), StringComparer.OrdinalIgnoreCase) Then d(Col(p)) = Db(p.GetValue(Me))
        Next
        For Each kv In Udf
            If cols.Contains(kv.Key, StringComparer.OrdinalIgnoreCase) Then d(kv.Key) = Db(kv.Value)
        Next
        Return d
    End Function

    Friend Shared Function Db(v As Object) As Object
        If v Is Nothing OrElse (TypeOf v Is Date AndAlso CDate(v) = Nothing) Then Return DBNull.Value
        If v.GetType.IsEnum Then Return Stored(v)
        Return v
    End Function

    Friend Function KeyWhere(first As Integer) As String
        Return String.Join(" AND ", Keys.Select(Function(k, i) """" & Col(Iface.GetProperty(k)) & """=@p" & (first + i)))
    End Function

    Friend Sub Insert(d As Dictionary(Of String, Object))
        Comp.Exec("INSERT INTO """ & Tbl & """ (" & String.Join(",", d.Keys.Select(Function(k) """" & k & """")) & ") VALUES (" &
                  String.Join(",", d.Keys.Select(Function(k, i) "@p" & i)) & ")", d.Values.ToArray)
    End Sub

    ''' <summary>The line collections kept in a table (those whose table the company file has).</summary>
    Friend Function LineSets() As IEnumerable(Of Lines)
        Return Subs.OfType(Of Lines).Where(Function(l) l.Tbl <> "" AndAlso Comp.Columns(l.Tbl).Count > 0)
    End Function

    ''' <summary>Runs a change inside a savepoint; errors become the company's last error.</summary>
    Friend Function Run(a As Action) As Integer
        Comp.SetErr(0, "")
        Comp.Exec("SAVEPOINT bo")
        Try
            a()
            Comp.Exec("RELEASE bo")
            Return 0
        Catch ex As Exception
            Comp.Exec("ROLLBACK TO bo")
            Comp.Exec("RELEASE bo")
            ' Every failure gives code -1 with the exception's message, whereas the DI API returns
            ' distinct negative error codes.
            Return Comp.SetErr(-1, ex.Message)
        End Try
    End Function

    Public Overridable Function GetByKey(key As Object, Optional key2 As Object = Nothing) As Boolean
        Try
            Using c = Comp.Cmd("SELECT * FROM """ & Tbl & """ WHERE " & KeyWhere(0), If(key2 Is Nothing, {key}, {key, key2})), r = c.ExecuteReader
                If Not r.Read Then Return False
                Restore(FromCols(Row(r)), True)
            End Using
            For Each l In LineSets()
                l.Load(Comp.Rows("SELECT * FROM """ & l.Tbl & """ WHERE """ & l.Link & """=@p0", KeyValue).Select(Function(r) l.FromCols(r)))
            Next
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Overridable Function Add() As Integer
        Return Run(Sub()
                       Dim p = Iface.GetProperty(Keys(0))
                       If AutoKey AndAlso (Not p.CanWrite OrElse Val(CStr(KeyValue())) = 0) Then
                           ' The key is the table's largest plus one, so after 40 it is 41, and if
                           ' row 41 is then removed the next Add gives 41 again; the DI API takes
                           ' keys from its own numbering and does not reuse them.
                           SetP(p, CInt(If(Comp.Scalar("SELECT MAX(""" & Col(p) & """) FROM """ & Tbl & """", False), 0)) + 1)
                       End If
                       Insert(ToCols)
                       SaveLines()
                       Comp.NewKey = CStr(KeyValue())
                   End Sub)
    End Function

    Public Overridable Function Update() As Integer
        Return Run(Sub()
                       Dim d = ToCols()
                       Dim k = Keys.Select(Function(n) Db(Iface.GetProperty(n).GetValue(Me)))
                       If Comp.Exec("UPDATE """ & Tbl & """ SET " & String.Join(",", d.Keys.Select(Function(c, i) """" & c & """=@p" & i)) &
                                    " WHERE " & KeyWhere(d.Count), d.Values.Concat(k).ToArray) = 0 Then Throw New Exception("No matching record found")
                       SaveLines()
                   End Sub)
    End Function

    Public Overridable Function Remove() As Integer
        Return Run(Sub()
                       For Each l In LineSets()
                           Comp.Exec("DELETE FROM """ & l.Tbl & """ WHERE """ & l.Link & """=@p0", KeyValue)
                       Next
                       Comp.Exec("DELETE FROM """ & Tbl & """ WHERE " & KeyWhere(0), Keys.Select(Function(n) Db(Iface.GetProperty(n).GetValue(Me))).ToArray)
                   End Sub)
    End Function

    Private Sub SaveLines()
        For Each l In LineSets()
            Comp.Exec("DELETE FROM """ & l.Tbl & """ WHERE """ & l.Link & """=@p0", KeyValue)
            Dim cur = l.Cur
            Dim lastLine = If(l.LineCol = "", 0, l.Rows.Max(Function(r) If(r.ContainsKey(l.LineCol), CInt(r(l.LineCol)), 0)))
            For i = 0 To l.Count - 1
                l.SetCurrentLine(i)
                If l.Filled Then
                    Dim d = l.ToCols
                    d(l.Link) = KeyValue()
                    If l.LineCol <> "" AndAlso Not d.ContainsKey(l.LineCol) Then lastLine += 1 : d(l.LineCol) = lastLine
                    l.Insert(d)
                End If
            Next
            l.SetCurrentLine(cur)
        Next
    End Sub

    Public Function GetAsXML() As String
        Dim x = <BOM><BO><AdmInfo><Object><%= ObjType %></Object></AdmInfo></BO></BOM>
        ToXml(x.<BO>(0))
        Return x.ToString
    End Function

    Friend Overridable Function XmlRows() As IEnumerable(Of Dictionary(Of String, Object))
        Return {Snap()}
    End Function

    Friend Sub ToXml(bo As XElement)
        bo.Add(New XElement(Me.GetType.Name, XmlRows.Select(Function(d) New XElement("row", d.Select(Function(kv) New XElement(kv.Key, Recordset.Str(kv.Value)))))))
        For Each s In Subs()
            s.ToXml(bo)
        Next
    End Sub

    Friend Sub FromXml(bo As XElement)
        Dim e = bo.Element(Me.GetType.Name)
        If e IsNot Nothing Then Load(e.Elements("row").Select(Function(r) r.Elements.ToDictionary(Function(x) x.Name.LocalName, Function(x) CObj(x.Value), StringComparer.OrdinalIgnoreCase)))
        For Each s In Subs()
            s.FromXml(bo)
        Next
    End Sub

    Friend Overridable Sub Load(rows As IEnumerable(Of Dictionary(Of String, Object)))
        If rows.Any Then Restore(rows.First, True)
    End Sub

    Friend Function ReadXml(xml As String) As XElement
        Return If(Comp.XMLAsString, XElement.Parse(xml), XElement.Load(xml)).Element("BO")
    End Function

    Public Function UpdateFromXML(xml As String) As Integer
        FromXml(ReadXml(xml))
        Return Update()
    End Function

    Public Sub SaveXML(ByRef fileName As String)
        IO.File.WriteAllText(fileName, GetAsXML)
    End Sub

    Public ReadOnly Property Browser As New Browser(Me)
End Class

Public Class Browser
    Inherits Obj
    Private ReadOnly Owner As BO

    Friend Sub New(o As BO)
        Owner = o
    End Sub

    ''' <summary>
    ''' index is ignored and the object is read from the start of the XML, whereas the DI API's
    ''' Browser.ReadXml reads the object at that index of the file.
    ''' </summary>
    Public Sub ReadXml(xml As String, index As Integer)
        Owner.FromXml(Owner.ReadXml(xml))
    End Sub
End Class

''' <summary>A collection of lines with a current line, whose fields are the object's properties.</summary>
Public MustInherit Class Lines
    Inherits BO

    Friend Rows As New List(Of Dictionary(Of String, Object))
    Friend Cur As Integer
    Friend Blank As Dictionary(Of String, Object)

    Friend Overrides Sub Init(c As Company, type As Integer)
        MyBase.Init(c, type)
        Blank = Snap()
        Load({})
    End Sub

    Friend ReadOnly Property Filled As Boolean
        Get
            Dim d = Snap()
            Return d.Any(Function(kv) Not Blank.ContainsKey(kv.Key) OrElse Not Equals(Blank(kv.Key), kv.Value))
        End Get
    End Property

    Friend Overrides Sub Load(rows As IEnumerable(Of Dictionary(Of String, Object)))
        Me.Rows.Clear()
        For Each d In rows
            Restore(Blank, True)
            Restore(d, False)
            Me.Rows.Add(Snap())
        Next
        If Me.Rows.Count = 0 Then Me.Rows.Add(Blank)
        Cur = 0
        Restore(Me.Rows(0), True)
    End Sub

    Friend Overrides Function XmlRows() As IEnumerable(Of Dictionary(Of String, Object))
        Rows(Cur) = Snap()
        Return Rows
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    Public Sub SetCurrentLine(LineNum As Integer)
        Rows(Cur) = Snap()
        Cur = LineNum
        Restore(Rows(Cur), True)
    End Sub

    Public Shadows Sub Add()
        Rows(Cur) = Snap()
        Rows.Add(Blank)
        SetCurrentLine(Rows.Count - 1)
    End Sub

    Public Sub Delete()
        Rows.RemoveAt(Cur)
        If Rows.Count = 0 Then Rows.Add(Blank)
        Cur = Math.Min(Cur, Rows.Count - 1)
        Restore(Rows(Cur), True)
    End Sub
End Class

Public Interface IUserFields
    ReadOnly Property Fields As Fields
End Interface

Public Class UserFields
    Inherits Obj
    Implements IUserFields

    Friend Sub New(o As BO)
        _Fields = New Fields(o)
    End Sub

    Public ReadOnly Property Fields As Fields Implements IUserFields.Fields
End Class
