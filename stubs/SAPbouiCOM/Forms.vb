' Stand-in for SAP Business One UI API (SAPbouiCOM): forms, items and their controls, data sources.
' Forms are built from form XML (.srf) by Application.LoadBatchActions or made empty by Forms.Add.

Public Class Forms
    Inherits Coll(Of Form)
    Friend App As Application
    Friend Act As Form

    Public ReadOnly Property ActiveForm As Form
        Get
            Return If(L.Contains(Act), Act, L.LastOrDefault)
        End Get
    End Property

    Public Function Add(FormType As String, Optional BorderStyle As BoFormTypes = BoFormTypes.ft_Fixed) As Form
        Dim f As New Form With {.App = App, .UniqueID = FormType, .TypeEx = FormType, .BorderStyle = BorderStyle}
        L.Add(f) : Act = f
        Return f
    End Function

    Public Function GetFormByTypeAndCount(Type As Integer, Count As Integer) As Form
        Return L.Where(Function(f) f.TypeEx = Type.ToString).ElementAt(Count - 1)
    End Function

    Friend Sub Load(x As XElement, add As Boolean)
        Dim f As Form
        If add Then
            If Find(x.@uid) IsNot Nothing Then Throw New Exception("Form " & x.@uid & " already exists")
            f = New Form With {.App = App, .UniqueID = x.@uid, .TypeEx = x.@uid}
            L.Add(f) : Act = f
        Else
            f = Item(x.@uid)
        End If
        Props(f, x, "FormType=TypeEx", "title=Title", "left=Left", "top=Top", "width=Width", "height=Height", "client_width=Width", "client_height=Height", "visible=Visible", "BorderStyle=BorderStyle", "mode=Mode")
        For Each d In x.<datasources>.<userdatasources>.<action>.<datasource>
            f.DataSources.UserDataSources.L.Add(New UserDataSource With {.UID = d.@uid, .DataType = CInt(Val(d.@type))})
        Next
        For Each d In x.<datasources>.<dbdatasources>.<action>.<datasource>
            f.DataSources.DBDataSources.L.Add(New DBDataSource With {.TableName = d.@tablename})
        Next
        For Each d In x.<datasources>.<DataTables>.<DataTable>
            Dim t As New DataTable With {.Form = f, .UniqueID = d.@Uid}
            f.DataSources.DataTables.L.Add(t)
            If d.<Query>.Any Then t.ExecuteQuery(d.<Query>.Value) Else t.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, d.ToString)
        Next
        For Each a In x.<items>.<action>
            For Each i In a.<item>
                Dim it As Item
                If a.@type = "add" Then
                    it = New Item(f, i.@uid, CInt(Val(i.@type)))
                    f.Items.L.Add(it)
                Else
                    it = f.Items.Item(i.@uid)
                End If
                it.Load(i)
            Next
        Next
    End Sub
End Class

Public Class Form
    Inherits UIObject
    Friend App As Application
    Public Property UniqueID As String
    Public Property TypeEx As String
    Public Property Title As String = ""
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property MaxWidth As Integer
    Public Property MaxHeight As Integer
    Public Property Visible As Boolean = True
    Public Property BorderStyle As BoFormBorderStyle
    Public Property Mode As BoFormMode = BoFormMode.fm_OK_MODE
    Public Property State As BoFormStateEnum = BoFormStateEnum.fs_Restore
    Public Property ActiveItem As String = ""
    Public ReadOnly Property Items As New Items
    Public ReadOnly Property DataSources As New DataSources

    Public ReadOnly Property ClientWidth As Integer
        Get
            ' ClientWidth and ClientHeight equal Width and Height here. In the client, the client
            ' area excludes the border and the title bar.
            Return Width
        End Get
    End Property
    Public ReadOnly Property ClientHeight As Integer
        Get
            Return Height
        End Get
    End Property

    Friend Function Ev(Of T As {EvInfo, New})(type As BoEventTypes, Optional ItemUID As String = "") As T
        Return New T With {.FormUID = UniqueID, .FormTypeEx = TypeEx, .EventType = type, .ItemUID = ItemUID}
    End Function

    ''' <summary>
    ''' Freeze, Update and EnableMenu do nothing here. In the client they suspend or resume drawing,
    ''' redraw the form, and enable or disable a menu for the form.
    ''' </summary>
    Public Sub Freeze(NewVal As Boolean)
    End Sub
    Public Sub Update()
    End Sub
    Public Sub EnableMenu(MenuUID As String, EnableFlag As Boolean)
    End Sub

    Public Sub Resize(lWidth As Integer, lHeight As Integer)
        Width = lWidth : Height = lHeight
    End Sub

    Public Sub [Select]()
        App.Forms.Act = Me
        App.Pair(Ev(Of ItemEvent)(BoEventTypes.et_FORM_ACTIVATE))
    End Sub

    Public Sub Close()
        App.Pair(Ev(Of ItemEvent)(BoEventTypes.et_FORM_CLOSE), Sub() App.Pair(Ev(Of ItemEvent)(BoEventTypes.et_FORM_UNLOAD), Sub() App.Forms.L.Remove(Me)))
    End Sub

    Public Function GetAsXML() As String
        ' Only the form's position and its items' type and position are written. The client's form
        ' XML also holds titles, data sources, bindings and item properties.
        Return <Application><forms><action type="update">
                   <form uid=<%= UniqueID %> FormType=<%= TypeEx %> left=<%= Left %> top=<%= Top %> width=<%= Width %> height=<%= Height %>>
                       <items><action type="add"><%= From i In Items.L Select <item uid=<%= i.UniqueID %> type=<%= CInt(i.Type) %> left=<%= i.Left %> top=<%= i.Top %> width=<%= i.Width %> height=<%= i.Height %>/> %></action></items>
                   </form></action></forms></Application>.ToString
    End Function
End Class

Public Class Items
    Inherits Coll(Of Item)
End Class

Public Class Item
    Inherits UIObject
    Friend Form As Form
    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Type As BoFormItemTypes
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Enabled As Boolean = True
    Public Property Visible As Boolean = True
    Public Property ForeColor As Integer
    Public ReadOnly Property Specific As Object

    Friend Sub New(f As Form, uid As String, t As BoFormItemTypes)
        Form = f : UniqueID = uid : Type = t
        Dim s As ItemControl
        Select Case t
            Case BoFormItemTypes.it_EDIT : s = New EditText
            Case BoFormItemTypes.it_STATIC : s = New StaticText
            Case BoFormItemTypes.it_BUTTON : s = New Button
            Case BoFormItemTypes.it_COMBO_BOX : s = New ComboBox
            Case BoFormItemTypes.it_CHECK_BOX : s = New CheckBox
            Case BoFormItemTypes.it_OPTION_BUTTON : s = New OptionBtn
            Case BoFormItemTypes.it_MATRIX : s = New Matrix
            Case BoFormItemTypes.it_GRID : s = New Grid
            Case Else : s = New ItemControl
        End Select
        s.It = Me : Specific = s
    End Sub

    Friend Sub Load(x As XElement)
        Props(Me, x, "left=Left", "top=Top", "width=Width", "height=Height", "visible=Visible", "enabled=Enabled")
        For Each s In x.<specific>
            Props(Specific, s, "caption=Caption", "val_on=ValOn", "SelectionMode=SelectionMode", "CollapseLevel=CollapseLevel")
            If s.@DataTable IsNot Nothing Then Specific.DataTable = Form.DataSources.DataTables.Item(s.@DataTable)
            For Each d In s.<databind>
                CType(Specific, ItemControl).DataBind.SetBound(d.@databound = "1", If(d.@table, ""), If(d.@alias, ""))
            Next
            For Each v In s.<ValidValues>.<action>.<ValidValue>
                Specific.ValidValues.Add(v.@value, v.@description)
            Next
            For Each c In s.<columns>.<action>.<column>
                Dim col As New Column With {.It = Me, .UniqueID = c.@uid}
                For Each d In c.<databind>
                    col.DataBind.SetBound(d.@databound = "1", If(d.@table, ""), If(d.@alias, ""))
                Next
                CType(Specific, Matrix).Columns.L.Add(col)
            Next
        Next
    End Sub

    ' Raises click (and item pressed for a button); item "1" pressed in find mode loads the form's
    ' data (form data load event, DBDataSources.Search) and puts the form in OK mode. RightClick raises
    ' the right-click event (on the cell ColUID, Row of a matrix); the entry Choose of the context
    ' menu (1280) is chosen before its after-event.
    Public Sub Click(Optional RightClick As Boolean = False, Optional ColUID As String = "", Optional Row As Integer = -1, Optional Choose As String = "")
        If Not Enabled Then Return
        Dim f = Form, a = Form.App, m = Form.Mode
        If RightClick Then
            Dim e = f.Ev(Of ContextMenuInfo)(BoEventTypes.et_RIGHT_CLICK, UniqueID)
            e.ColUID = ColUID : e.Row = Row
            a.Pair(e, Sub() If Choose <> "" Then a.Menus.Item("1280").SubMenus.Item(Choose).Activate())
            Return
        End If
        f.ActiveItem = UniqueID
        If Not a.Pair(f.Ev(Of ItemEvent)(BoEventTypes.et_CLICK, UniqueID)) Then Return
        If Type = BoFormItemTypes.it_BUTTON AndAlso Not a.Pair(f.Ev(Of ItemEvent)(BoEventTypes.et_ITEM_PRESSED, UniqueID)) Then Return
        ' Pressing item 1 does something here only in find mode. In add or update mode nothing is
        ' written, whereas the client adds or updates the record.
        If UniqueID = "1" AndAlso m = BoFormMode.fm_FIND_MODE Then
            a.Pair(f.Ev(Of BusinessObjectInfo)(BoEventTypes.et_FORM_DATA_LOAD), Sub()
                                                                                     f.DataSources.DBDataSources.Search(f)
                                                                                     f.Mode = BoFormMode.fm_OK_MODE
                                                                                 End Sub)
        End If
    End Sub
End Class

Public Class DataBind
    Inherits UIObject
    Public Property DataBound As Boolean
    Public Property TableName As String = ""
    Public Property [Alias] As String = ""
    Friend Sub SetBound(Bound As Boolean, Table As String, AliasName As String)
        DataBound = Bound : TableName = Table : [Alias] = AliasName
    End Sub
End Class

' Base of the item controls: the value is the bound user data source's, else the control's own.
Public Class ItemControl
    Inherits UIObject
    Friend It As Item
    Private V As String = ""
    Public ReadOnly Property DataBind As New DataBind

    Private ReadOnly Property UDS As UserDataSource
        Get
            If DataBind.DataBound AndAlso DataBind.TableName = "" Then Return It.Form.DataSources.UserDataSources.Item(DataBind.Alias)
            Return Nothing
        End Get
    End Property

    Public Property Value As String
        Get
            Return If(UDS Is Nothing, V, UDS.ValueEx)
        End Get
        Set(s As String)
            If UDS Is Nothing Then V = s Else UDS.ValueEx = s
        End Set
    End Property

    Public Property Active As Boolean
        Get
            Return It.Form.ActiveItem = It.UniqueID
        End Get
        Set(b As Boolean)
            If b Then
                It.Form.ActiveItem = It.UniqueID
            ElseIf Active Then
                It.Form.ActiveItem = ""
            End If
        End Set
    End Property
End Class

Public Class EditText
    Inherits ItemControl
    Public Property [String] As String
        Get
            Return Value
        End Get
        Set(s As String)
            Value = s
        End Set
    End Property
    ' Raises the picker event; closing the picker activates the form again.
    Public Sub ClickPicker()
        If It.Form.App.Pair(It.Form.Ev(Of ItemEvent)(BoEventTypes.et_PICKER_CLICKED, It.UniqueID)) Then It.Form.Select()
    End Sub
End Class

Public Class StaticText
    Inherits ItemControl
    Public Property Caption As String = ""
End Class

Public Class Button
    Inherits ItemControl
    Public Property Caption As String = ""
End Class

Public Class ButtonCombo
    Inherits ItemControl
    Public ReadOnly Property ValidValues As New ValidValues
End Class

Public Class ComboBox
    Inherits ItemControl
    Public ReadOnly Property ValidValues As New ValidValues
    Public ReadOnly Property Selected As ValidValue
        Get
            Return ValidValues.Find(Value)
        End Get
    End Property
End Class

Public Class CheckBox
    Inherits ItemControl
    Public Property Checked As Boolean
        Get
            ' Checked compares with Y and writes Y or N, whatever ValOn or ValOff the form sets.
            ' The UI API check box uses those values.
            Return Value = "Y"
        End Get
        Set(b As Boolean)
            Value = If(b, "Y", "N")
        End Set
    End Property
End Class

Public Class OptionBtn
    Inherits ItemControl
    Public Property ValOn As String = "1"
    Public Property Selected As Boolean
        Get
            Return Value = ValOn
        End Get
        Set(b As Boolean)
            If b Then
                Value = ValOn
            ElseIf Selected Then
                Value = ""
            End If
        End Set
    End Property
End Class

Public Class ValidValues
    Inherits Coll(Of ValidValue)
    Sub New()
        KeyName = "Value"
    End Sub
    Public Function Add(Value As String, Description As String) As ValidValue
        Dim v As New ValidValue With {.Value = Value, .Description = Description}
        L.Add(v)
        Return v
    End Function
    Public Sub Remove(Index As Object, Optional SearchKey As BoSearchKey = BoSearchKey.psk_Index)
        L.Remove(Item(If(SearchKey = BoSearchKey.psk_Index, CObj(CInt(Index)), CStr(Index))))
    End Sub
End Class

Public Class ValidValue
    Inherits UIObject
    Public Property Value As String
    Public Property Description As String
End Class

Public Class Matrix
    Inherits ItemControl
    Public ReadOnly Property Columns As New Columns
End Class

Public Class Columns
    Inherits Coll(Of Column)
End Class

Public Class Column
    Inherits UIObject
    Friend It As Item
    Public Property UniqueID As String
    Public ReadOnly Property DataBind As New DataBind
    Private ReadOnly C As New Dictionary(Of Integer, Cell)
    Public ReadOnly Property Cells As Column
        Get
            Return Me
        End Get
    End Property
    ' Cells.Item(row): each cell holds its own edit text.
    Public Function Item(Row As Integer) As Cell
        ' A new cell's Specific is always an unbound edit text, whatever the column's type or
        ' binding. In the UI API the cell's Specific matches the column type.
        If Not C.ContainsKey(Row) Then C(Row) = New Cell With {.Specific = New EditText With {.It = It}}
        Return C(Row)
    End Function
End Class

Public Class Cell
    Inherits UIObject
    Public Property Specific As Object
End Class

' A grid shows its data table. With CollapseLevel k its rows are grouped on the first k columns:
' each group has a header row (not a leaf) whose rows show once it is expanded.
Public Class Grid
    Inherits ItemControl
    Public Property DataTable As DataTable
    Public Property SelectionMode As BoMatrixSelect
    Public Property CollapseLevel As Integer
    Public ReadOnly Property Rows As New GridRows With {.G = Me}
    Private ReadOnly C As New GridColumns
    Public ReadOnly Property Columns As GridColumns
        Get
            If DataTable IsNot Nothing Then
                For Each d In DataTable.Columns.L
                    ' Every grid column is created as a combo box column. In the UI API grid
                    ' columns are edit text columns unless their type is changed.
                    If C.Find(d.Name) Is Nothing Then C.L.Add(New ComboBoxColumn With {.UniqueID = d.Name})
                Next
            End If
            Return C
        End Get
    End Property
End Class

Public Class GridColumns
    Inherits Coll(Of GridColumn)
End Class

Public Class GridColumn
    Inherits UIObject
    Public Property UniqueID As String
    Public Property Editable As Boolean = True
    Public Property Width As Integer = 80
    Public Property RightJustified As Boolean
End Class

Public Class ComboBoxColumn
    Inherits GridColumn
    Public ReadOnly Property ValidValues As New ValidValues
End Class

Public Class GridRows
    Inherits UIObject
    Friend G As Grid
    Public ReadOnly Property SelectedRows As New SelectedRows
    Private ReadOnly Exp As New HashSet(Of String)
    ' The shown rows as paths: a header is its group's keys, a row ends with ChrW(2) and its index.
    Private Function Shown() As List(Of String)
        Dim l As New List(Of String)
        If G.DataTable Is Nothing Then Return l
        For r = 0 To G.DataTable.R.Count - 1
            Dim p = "", vis = True
            For j = 0 To G.CollapseLevel - 1
                p &= ChrW(1) & CStr(G.DataTable.R(r)(j))
                If vis AndAlso Not l.Contains(p) Then l.Add(p)
                vis = vis AndAlso Exp.Contains(p)
            Next
            If vis Then l.Add(p & ChrW(1) & ChrW(2) & r)
        Next
        Return l
    End Function
    Public ReadOnly Property Count As Integer
        Get
            Return Shown.Count
        End Get
    End Property
    Public Function IsSelected(RowIndex As Integer) As Boolean
        Return SelectedRows.L.Contains(RowIndex)
    End Function
    Public Function IsLeaf(RowIndex As Integer) As Boolean
        Return Shown()(RowIndex).Contains(ChrW(2))
    End Function
    Public Function IsExpanded(RowIndex As Integer) As Boolean
        Return Exp.Contains(Shown()(RowIndex))
    End Function
    Public Sub Expand(RowIndex As Integer)
        Exp.Add(Shown()(RowIndex))
    End Sub
    Public Function GetParent(RowIndex As Integer) As Integer
        Dim l = Shown(), p = l(RowIndex)
        Return l.IndexOf(p.Substring(0, p.LastIndexOf(ChrW(1))))
    End Function
End Class

Public Class SelectedRows
    Inherits UIObject
    Friend L As New List(Of Integer)
    Public ReadOnly Property Count As Integer
        Get
            Return L.Count
        End Get
    End Property
    Public Sub Clear()
        L.Clear()
    End Sub
    Public Sub Add(RowIndex As Integer)
        If Not L.Contains(RowIndex) Then L.Add(RowIndex)
    End Sub
    Public Sub AddRange(RowIndex As Integer, Count As Integer)
        For r = RowIndex To RowIndex + Count - 1
            Add(r)
        Next
    End Sub
    Public Sub Remove(RowIndex As Integer)
        L.Remove(RowIndex)
    End Sub
    Public Function Item(Index As Integer, OrderType As BoOrderType) As Integer
        Return If(OrderType = BoOrderType.ot_RowOrder, L.OrderBy(Function(r) r).ElementAt(Index), L(Index))
    End Function
End Class

Public Class DataSources
    Inherits UIObject
    Public ReadOnly Property UserDataSources As New UserDataSources
    Public ReadOnly Property DBDataSources As New DBDataSources
    Public ReadOnly Property DataTables As New DataTables
End Class

Public Class UserDataSources
    Inherits Coll(Of UserDataSource)
    Sub New()
        KeyName = "UID"
    End Sub
End Class

Public Class UserDataSource
    Inherits UIObject
    Public Property UID As String
    Public Property DataType As BoDataType
    Public Property ValueEx As String = ""
    Public ReadOnly Property Value As String
        Get
            Return ValueEx
        End Get
    End Property
End Class

Public Class DBDataSources
    Inherits Coll(Of DBDataSource)
    Sub New()
        KeyName = "TableName"
    End Sub
    ' Find mode: the first data source takes the first row of its table matching the values typed
    ' in the items bound to it; the others (a document's lines) take the rows of its DocEntry.
    Friend Sub Search(f As Form)
        If L.Count = 0 Then Return
        Dim c = f.App.Company.GetDICompany(), h = L(0), w = "", a As New List(Of Object)
        For Each i In f.Items.L
            Dim s As ItemControl = i.Specific
            If s.DataBind.TableName = h.TableName AndAlso s.Value <> "" Then
                w &= " AND """ & s.DataBind.Alias & """=@p" & a.Count
                a.Add(s.Value)
            End If
        Next
        ' Only the first matching row is taken. The client instead offers a list to choose from
        ' when several records match.
        h.R = c.Rows("SELECT * FROM """ & h.TableName & """ WHERE 1=1" & w & " LIMIT 1", a.ToArray)
        For Each d In L.Skip(1)
            d.R = c.Rows("SELECT * FROM """ & d.TableName & """ WHERE DocEntry=@p0", h.GetValue("DocEntry", 0))
        Next
    End Sub
End Class

Public Class DBDataSource
    Inherits UIObject
    Public Property TableName As String
    Friend R As New List(Of Dictionary(Of String, Object))
    ' The field's value in the row RecordNumber, as text.
    Public Function GetValue(Index As Object, RecordNumber As Integer) As String
        Return Convert.ToString(R(RecordNumber)(Index), Globalization.CultureInfo.InvariantCulture)
    End Function
End Class

Public Class DataTables
    Inherits Coll(Of DataTable)
End Class
