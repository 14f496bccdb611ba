' Stand-in for SAP Business One UI API (SAPbouiCOM): the form data table (columns, rows, values,
' query through the DI company's Recordset, XML serialization).
' XML: <DataTable Uid=".."><Columns><Column Uid=".." Type=".." MaxLength=".."/></Columns>
' <Rows><Row><Cells><Cell><ColumnUid>..</ColumnUid><Value>..</Value></Cell></Cells></Row></Rows></DataTable>
' Dates are written yyyyMMdd, numbers with a point.
Imports System.Globalization

Public Class DataTable
    Inherits UIObject
    Friend Form As Form
    Friend R As New List(Of Object())
    Public Property UniqueID As String
    Public ReadOnly Property Columns As New DataColumns
    Public ReadOnly Property Rows As New DataRows With {.T = Me}

    Public Function GetValue(Column As Object, rowIndex As Integer) As Object
        Return R(rowIndex)(Columns.L.IndexOf(Columns.Item(Column)))
    End Function

    Public Sub ExecuteQuery(Query As String)
        Dim rs As Object = CObj(Form.App.Company.GetDICompany()).GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(Query)
        Dim n As Integer = rs.Fields.Count
        Columns.L.Clear() : R.Clear()
        For i = 0 To n - 1
            Dim t As BoFieldsType
            ' Each column's type comes from the first row's value, so a query with no rows gives
            ' only alphanumeric columns. The UI API types the columns from the query's fields.
            Select Case Type.GetTypeCode(If(rs.EoF, "", rs.Fields.Item(i).Value).GetType)
                Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64 : t = BoFieldsType.ft_Integer
                Case TypeCode.Double, TypeCode.Decimal, TypeCode.Single : t = BoFieldsType.ft_Float
                Case TypeCode.DateTime : t = BoFieldsType.ft_Date
                Case Else : t = BoFieldsType.ft_AlphaNumeric
            End Select
            Columns.L.Add(New DataColumn With {.Name = rs.Fields.Item(i).Name, .Type = t})
        Next
        While Not rs.EoF
            Dim v(n - 1) As Object
            For i = 0 To n - 1
                v(i) = rs.Fields.Item(i).Value
            Next
            R.Add(v)
            rs.MoveNext()
        End While
    End Sub

    Public Function SerializeAsXML(Optional XmlSelect As BoDataTableXmlSelect = BoDataTableXmlSelect.dxs_All) As String
        Return <DataTable Uid=<%= UniqueID %>>
                   <Columns><%= From c In Columns.L Select <Column Uid=<%= c.Name %> Type=<%= CInt(c.Type) %> MaxLength=<%= c.MaxLength %>/> %></Columns>
                   <Rows><%= From v In R Select <Row><Cells><%= From c In Columns.L Select <Cell><ColumnUid><%= c.Name %></ColumnUid><Value><%= Ser(v(Columns.L.IndexOf(c))) %></Value></Cell> %></Cells></Row> %></Rows>
               </DataTable>.ToString
    End Function

    Public Sub LoadSerializedXML(XmlSelect As BoDataTableXmlSelect, XmlStr As String)
        Dim x = XElement.Parse(XmlStr)
        If x.<Columns>.Any Then
            Columns.L.Clear()
            For Each c In x.<Columns>.<Column>
                Columns.L.Add(New DataColumn With {.Name = c.@Uid, .Type = CInt(Val(c.@Type)), .MaxLength = CInt(Val(c.@MaxLength))})
            Next
        End If
        R.Clear()
        For Each rw In x.<Rows>.<Row>
            Dim v(Columns.Count - 1) As Object
            For Each c In Columns.L
                v(Columns.L.IndexOf(c)) = Obj(c.Type, If(rw.<Cells>.<Cell>.FirstOrDefault(Function(e) e.<ColumnUid>.Value = c.Name)?.<Value>.Value, ""))
            Next
            R.Add(v)
        Next
    End Sub

    Private Shared Function Obj(t As BoFieldsType, s As String) As Object
        Select Case t
            Case BoFieldsType.ft_Date : Return If(s = "", Nothing, CObj(Date.ParseExact(s, "yyyyMMdd", CultureInfo.InvariantCulture)))
            Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber : Return CInt(Val(s))
            Case BoFieldsType.ft_AlphaNumeric, BoFieldsType.ft_Text : Return s
            Case Else : Return Val(s)
        End Select
    End Function

    Private Shared Function Ser(v As Object) As String
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyyMMdd")
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function
End Class

Public Class DataColumns
    Inherits Coll(Of DataColumn)
    Sub New()
        KeyName = "Name"
    End Sub
End Class

Public Class DataColumn
    Inherits UIObject
    Public Property Name As String
    Public Property Type As BoFieldsType
    Public Property MaxLength As Integer
End Class

Public Class DataRows
    Inherits UIObject
    Friend T As DataTable
    Public ReadOnly Property Count As Integer
        Get
            Return T.R.Count
        End Get
    End Property
End Class
