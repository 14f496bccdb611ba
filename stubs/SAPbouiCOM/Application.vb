' Stand-in for SAP Business One UI API (SAPbouiCOM): the client application (connection, forms,
' menus, status bar, message box, event filters and the events it raises).
' The company is named by the environment variables B1STUB_SERVER (folder of the SQLite company
' files) and B1STUB_COMPANYDB (company name).

Public MustInherit Class UIObject
    Inherits MarshalByRefObject
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
    ' Sets the properties named in "attribute=Property" pairs from the XML attributes present.
    Friend Shared Sub Props(o As Object, x As XElement, ParamArray m() As String)
        For Each p In m
            Dim a = p.Split("="c), v = x.Attribute(a(0)), pi = o.GetType.GetProperty(a(1))
            If v IsNot Nothing AndAlso pi IsNot Nothing Then
                pi.SetValue(o, If(pi.PropertyType.IsEnum, [Enum].ToObject(pi.PropertyType, CInt(Val(v.Value))), Convert.ChangeType(If(pi.PropertyType Is GetType(Boolean), CObj(v.Value = "1"), v.Value), pi.PropertyType)))
            End If
        Next
    End Sub
End Class

' A collection read by index or by the key property named by KeyName.
Public MustInherit Class Coll(Of T As UIObject)
    Inherits UIObject
    Friend L As New List(Of T)
    Friend KeyName As String = "UniqueID"
    Public ReadOnly Property Count As Integer
        Get
            Return L.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(Index As Object) As T
        Get
            If TypeOf Index Is String Then Return [Get](Index)
            Return L(CInt(Index))
        End Get
    End Property
    Friend Overridable Function [Get](k As String) As T
        Dim x = Find(k)
        If x Is Nothing Then Throw New Exception(Me.GetType.Name & " : '" & k & "' not found")
        Return x
    End Function
    Friend Overridable Function Find(k As String) As T
        Return L.FirstOrDefault(Function(x) CStr(CallByName(x, KeyName, CallType.Get)) = k)
    End Function
End Class

Public Class SboGuiApiClass
    Inherits UIObject
    Private Shared ReadOnly Apps As New Dictionary(Of String, Application)
    Private A As Application
    Public Sub connect(ConnectionString As String)
        ' ConnectionString is ignored and the company comes from the two environment variables.
        ' The client connects with the connection string it hands to the add-in.
        Dim s = Environment.GetEnvironmentVariable("B1STUB_SERVER"), d = Environment.GetEnvironmentVariable("B1STUB_COMPANYDB")
        If s Is Nothing OrElse d Is Nothing Then Throw New Exception("No SAP Business One client: B1STUB_SERVER and B1STUB_COMPANYDB are not set")
        SyncLock Apps
            If Not Apps.TryGetValue(s & "|" & d, A) Then
                A = New Application
                A.Company.Server = s : A.Company.Db = d
                Apps.Add(s & "|" & d, A)
            End If
        End SyncLock
    End Sub
    Public Function GetApplication(Optional Index As Integer = -1) As Application
        Return A
    End Function
End Class

Public Class EvInfo
    Inherits UIObject
    Public Property FormUID As String
    Public Property FormTypeEx As String
    Public Property ItemUID As String = ""
    Public Property ColUID As String = ""
    Public Property Row As Integer = -1
    Public Property MenuUID As String
    Public Property EventType As BoEventTypes
    Public Property BeforeAction As Boolean
    Public Property Modifiers As BoModifiersEnum
End Class
Public Class ItemEvent
    Inherits EvInfo
End Class
Public Class MenuEvent
    Inherits EvInfo
End Class
Public Class BusinessObjectInfo
    Inherits EvInfo
End Class
Public Class ContextMenuInfo
    Inherits EvInfo
End Class

Public Class Application
    Inherits UIObject
    Public ReadOnly Property Forms As New Forms With {.App = Me}
    Public ReadOnly Property Menus As New Menus With {.App = Me, .Root = True}
    Public ReadOnly Property StatusBar As New StatusBar
    Public ReadOnly Property Desktop As New Desktop
    Public ReadOnly Property Company As New Company
    Public Property MetadataAutoRefresh As Boolean = True
    Private Filters As EventFilters
    Private Results As String = ""

    Public Event ItemEvent(FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event MenuEvent(ByRef pVal As MenuEvent, ByRef BubbleEvent As Boolean)
    Public Event FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    Public Event RightClickEvent(ByRef eventInfo As ContextMenuInfo, ByRef BubbleEvent As Boolean)

    ' Raises one event; returns BubbleEvent. Item, right-click and form data events pass the event filters.
    Friend Function Fire(e As EvInfo) As Boolean
        Dim b = True
        If TypeOf e Is MenuEvent Then
            RaiseEvent MenuEvent(e, b)
        ElseIf Filters Is Nothing OrElse Filters.Count = 0 OrElse Filters.L.Any(Function(f) (f.EventType = e.EventType OrElse f.EventType = BoEventTypes.et_ALL_EVENTS) AndAlso (f.Count = 0 OrElse f.L.Any(Function(x) x.StringValue = e.FormTypeEx))) Then
            If TypeOf e Is ItemEvent Then
                RaiseEvent ItemEvent(e.FormUID, e, b)
            ElseIf TypeOf e Is ContextMenuInfo Then
                RaiseEvent RightClickEvent(e, b)
            Else
                RaiseEvent FormDataEvent(e, b)
            End If
        End If
        Return b
    End Function

    ' Raises the event before the action, does the action unless cancelled, then raises it after.
    Friend Function Pair(e As EvInfo, Optional act As Action = Nothing) As Boolean
        e.BeforeAction = True
        If Not Fire(e) Then Return False
        If act IsNot Nothing Then act()
        e.BeforeAction = False
        Fire(e)
        Return True
    End Function

    ' Creates or updates forms from form XML (.srf): Application/forms/action[@type]/form.
    Public Sub LoadBatchActions(XmlStr As String)
        Dim errs As New List(Of XElement)
        Try
            For Each a In XDocument.Parse(XmlStr).Root.<forms>.<action>
                For Each x In a.<form>
                    Try
                        Forms.Load(x, a.@type = "add")
                    Catch ex As Exception
                        errs.Add(<error code="-1" descr=<%= ex.Message %>/>)
                    End Try
                Next
            Next
        Catch ex As Exception
            errs.Add(<error code="-1" descr=<%= ex.Message %>/>)
        End Try
        Results = <result><errors><%= errs %></errors></result>.ToString(SaveOptions.DisableFormatting)
    End Sub

    Public Function GetLastBatchResults() As String
        Return Results
    End Function

    Public Function CreateObject(ObjectType As BoCreatableObjectType) As Object
        ' ObjectType is ignored and menu creation params are always returned. The UI API creates
        ' an object of the type asked for.
        Return New MenuCreationParams
    End Function

    ' Raises the menu event; menus 1281 (find) and 1282 (add) switch the active form's mode.
    Public Sub ActivateMenuItem(MenuUID As String)
        Pair(New MenuEvent With {.MenuUID = MenuUID},
             Sub()
                 Dim f = Forms.ActiveForm
                 If f Is Nothing Then Return
                 If MenuUID = "1281" Then f.Mode = BoFormMode.fm_FIND_MODE
                 If MenuUID = "1282" Then f.Mode = BoFormMode.fm_ADD_MODE
             End Sub)
    End Sub

    Public Sub SetFilter(Filters As EventFilters)
        Me.Filters = Filters
    End Sub

    Public Function GetFilter() As EventFilters
        Return If(Filters, New EventFilters)
    End Function

    ' Writes the text and answers the default button.
    Public Function MessageBox(Text As String, Optional DefaultBtn As Integer = 1, Optional Btn1Caption As String = "Ok", Optional Btn2Caption As String = "", Optional Btn3Caption As String = "") As Integer
        ' No dialog is shown and DefaultBtn is returned at once. The client waits for the user and
        ' returns the button that was clicked.
        Console.WriteLine(Text)
        Return DefaultBtn
    End Function
End Class

Public Class Company
    Inherits UIObject
    Friend Server, Db As String
    Private DI As SAPbobsCOM.Company
    Public Property InstallationId As String = ""
    Public Property enableAlerts As Boolean = True

    Public Function GetDICompany() As SAPbobsCOM.Company
        If DI Is Nothing Then
            Dim c As New SAPbobsCOM.Company With {.Server = Server, .CompanyDB = Db}
            If c.Connect() <> 0 Then Throw New Exception("Connection to company " & Db & " failed")
            DI = c
        End If
        Return DI
    End Function

    Public ReadOnly Property UserName As String
        Get
            Return CObj(GetDICompany()).UserName
        End Get
    End Property

    Public Function GetConnectionContext(Cookie As String) As String
        Return Cookie & ";" & Server & ";" & Db
    End Function
End Class

Public Class Desktop
    Inherits UIObject
    Public Property Width As Integer = 1280
    Public Property Height As Integer = 1024
    Public Property Title As String = "SAP Business One"
End Class

Public Class StatusBar
    Inherits UIObject
    Public Sub SetText(Text As String, Optional Seconds As BoMessageTime = BoMessageTime.bmt_Short, Optional Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
        ' Seconds and Type are ignored, and the text goes to the console instead of the client's
        ' status bar.
        Console.WriteLine(Text)
    End Sub
    Public Function CreateProgressBar(Text As String, Maximum As Integer, Stoppable As Boolean) As ProgressBar
        Console.WriteLine(Text)
        Return New ProgressBar
    End Function
End Class

Public Class ProgressBar
    Inherits UIObject
    Public Property Value As Integer
    ''' <summary>
    ''' Does nothing here. In the client it removes the progress bar.
    ''' </summary>
    Public Sub [Stop]()
    End Sub
End Class

Public Class EventFilters
    Inherits Coll(Of EventFilter)
    Public Function Add(EventType As BoEventTypes) As EventFilter
        Dim f As New EventFilter With {.EventType = EventType}
        L.Add(f)
        Return f
    End Function
End Class

Public Class EventFilter
    Inherits Coll(Of EventForm)
    Public Property EventType As BoEventTypes
    Public Sub AddEx(FormType As String)
        L.Add(New EventForm With {.StringValue = FormType})
    End Sub
End Class

Public Class EventForm
    Inherits UIObject
    Public Property StringValue As String
End Class

' Application.Menus finds a menu anywhere in the tree by UID and creates an unknown UID as a
' top-level entry (the client's own menus).
Public Class Menus
    Inherits Coll(Of MenuItem)
    Friend App As Application
    Friend Root As Boolean
    Sub New()
        KeyName = "UID"
    End Sub
    Friend Overrides Function Find(k As String) As MenuItem
        For Each m In L
            If m.UID = k Then Return m
            Dim s = m.SubMenus.Find(k)
            If s IsNot Nothing Then Return s
        Next
        Return Nothing
    End Function
    Friend Overrides Function [Get](k As String) As MenuItem
        If Root AndAlso Find(k) Is Nothing Then L.Add(New MenuItem(App, k))
        Return MyBase.Get(k)
    End Function
    Public Function Exists(UID As String) As Boolean
        Return Find(UID) IsNot Nothing
    End Function
    Public Function AddEx(oParams As MenuCreationParams) As MenuItem
        If App.Menus.Find(oParams.UniqueID) IsNot Nothing Then Throw New Exception("Menu " & oParams.UniqueID & " already exists")
        Dim m As New MenuItem(App, oParams.UniqueID) With {.String = oParams.String, .Type = oParams.Type}
        L.Insert(If(oParams.Position >= 0 AndAlso oParams.Position <= L.Count, oParams.Position, L.Count), m)
        Return m
    End Function
    Public Sub RemoveEx(UID As String)
        If L.RemoveAll(Function(m) m.UID = UID) = 0 Then L.ForEach(Sub(m) m.SubMenus.RemoveEx(UID))
    End Sub
End Class

Public Class MenuItem
    Inherits UIObject
    Private ReadOnly App As Application
    Public ReadOnly Property UID As String
    Public Property [String] As String = ""
    Public Property Type As BoMenuType
    Public Property Enabled As Boolean = True
    Public ReadOnly Property SubMenus As Menus
    Friend Sub New(a As Application, u As String)
        App = a : UID = u : SubMenus = New Menus With {.App = a}
    End Sub
    Public Sub Activate()
        App.ActivateMenuItem(UID)
    End Sub
End Class

Public Class MenuCreationParams
    Inherits UIObject
    Public Property UniqueID As String
    Public Property [String] As String
    Public Property Type As BoMenuType
    Public Property Position As Integer = -1
    Public Property Image As String
End Class
