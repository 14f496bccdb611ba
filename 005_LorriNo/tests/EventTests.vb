Imports SAPbouiCOM

' The client's events reach the form classes registered with UI.Forms.Add.
Public Class EventTests
    <Fact> Sub FormClass_GetsItsItemMenuRightClickAndDataEvents()
        Dim f = EvForm.Open("L23A", EvForm.Srf("L23A", "L23FORM", "1:4", "tCode:16:Code"))
        ' Button 1 in find mode gives click, press and data-load events, then the menu and the
        ' right click each give their own pair; every event arrives twice, before and after.
        f.SBOForm.Mode = BoFormMode.fm_FIND_MODE
        f.SBOForm.Items.Item("1").Click()
        SBOTools.SBOapp.Menus.Item("1281").Activate()
        f.SBOForm.Items.Item("tCode").Click(True)
        ' Data events have an empty ItemUID, which is why their entries hold two spaces.
        Assert.Equal({"I et_CLICK 1 True", "I et_CLICK 1 False", "I et_ITEM_PRESSED 1 True", "I et_ITEM_PRESSED 1 False",
                      "D et_FORM_DATA_LOAD  True", "D et_FORM_DATA_LOAD  False", "M 1281 True", "M 1281 False", "R tCode True", "R tCode False"}, f.Log)
    End Sub

    <Fact> Sub LoadFiltersAndCheckEventFilter_SetWhichEventsReachTheForm()
        Dim f = EvForm.Open("L23B", EvForm.Srf("L23B", "L23FORM", "1:4"))
        Dim File = IO.Path.GetTempFileName
        ' Each "Events" line starts an event type by its number, and the lines after it name form
        ' types, with or without the Form> prefix; item pressed gets L23FORM and OTHER, data load
        ' gets L23FORM.
        IO.File.WriteAllLines(File, {"Events ItemPressed " & CInt(BoEventTypes.et_ITEM_PRESSED), "Form>L23FORM", "Form>OTHER", "Events DataLoad " & CInt(BoEventTypes.et_FORM_DATA_LOAD), "L23FORM"})
        SBOTools.UI.LoadFilters(File)
        f.SBOForm.Mode = BoFormMode.fm_FIND_MODE
        f.SBOForm.Items.Item("1").Click()
        ' Only item pressed and data load pass the filters now; the clicks logged in the first
        ' test are filtered out.
        Assert.Equal({"I et_ITEM_PRESSED 1 True", "I et_ITEM_PRESSED 1 False", "D et_FORM_DATA_LOAD  True", "D et_FORM_DATA_LOAD  False"}, f.Log)
        ' Adds to the filters read; a form type already there is not added twice.
        SBOTools.UI.CheckEventFilter(BoEventTypes.et_CLICK, "L23FORM")
        ' Item pressed already lists L23FORM, so its form count stays at 2, L23FORM and OTHER.
        SBOTools.UI.CheckEventFilter(BoEventTypes.et_ITEM_PRESSED, "L23FORM")
        Dim Flt = SBOTools.SBOapp.GetFilter
        ' Three filters: item pressed, data load and the click that was added.
        Assert.Equal(3, Flt.Count)
        Assert.Equal(2, Flt.Item(0).Count)
        f.Log.Clear()
        ' With the click filter added, this click logs click and press events, and no data load
        ' comes.
        f.SBOForm.Items.Item("1").Click()
        Assert.Equal({"I et_CLICK 1 True", "I et_CLICK 1 False", "I et_ITEM_PRESSED 1 True", "I et_ITEM_PRESSED 1 False"}, f.Log)
        ' A lone all-events filter for all forms counts as none: a new set replaces it.
        Flt = New EventFilters
        Flt.Add(BoEventTypes.et_ALL_EVENTS).AddEx("ALL_FORMS")
        SBOTools.SBOapp.SetFilter(Flt)
        SBOTools.UI.CheckEventFilter(BoEventTypes.et_CLICK, "L23FORM")
        Flt = SBOTools.SBOapp.GetFilter
        Assert.Equal(BoEventTypes.et_CLICK, Flt.Item(0).EventType)
        Assert.Equal(1, Flt.Count)
    End Sub

    <Fact> Sub PickerEvent_ComesAfterEachPickerClick()
        Dim f = EvForm.Open("L23C", EvForm.Srf("L23C", "L23FORM", "tDate:16:Date"))
        ' Each picker click ends with a PickerEvent to the form class, so two clicks log two
        ' entries.
        f.SBOForm.Items.Item("tDate").Specific.ClickPicker()
        f.SBOForm.Items.Item("tDate").Specific.ClickPicker()
        Assert.Equal(2, f.Log.Where(Function(l) l = "P tDate").Count)
    End Sub
End Class

''' <summary>A form class of an add-on: it loads its form from XML and logs the events it gets.</summary>
Friend Class EvForm
    Inherits clsSBOForms
    ''' <summary>
    ''' Events in arrival order, each as "kind detail before"; the tests compare it as a whole.
    ''' </summary>
    Public Log As New List(Of String)
    Private ReadOnly Uid, Xml As String

    Sub New(pUid As String, pXml As String)
        Uid = pUid : Xml = pXml
    End Sub

    ''' <summary>Connects to a new company (the UI events follow its client) and registers the form.</summary>
    Shared Function Open(pUid As String, pXml As String, Optional pTable As String = "", Optional pKey As String = "Code", Optional pSetup As Action = Nothing) As EvForm
        ' Each form uid gets a company named after it, so tests do not share tables.
        TestCompany.Connect("SBO" & pUid)
        SBOTools.UI.SBOApp = SBOTools.SBOapp
        ' pSetup runs after connecting and before registration, so the tables it creates exist
        ' when the form is added.
        If pSetup IsNot Nothing Then pSetup()
        Dim f As New EvForm(pUid, pXml)
        SBOTools.UI.Forms.Add(f, True, False, pTable, pKey)
        Return f
    End Function

    ''' <summary>Form XML with items "uid:type" or "uid:type:alias" (bound to a user data source of that name).</summary>
    Shared Function Srf(pUid As String, pType As String, ParamArray pItems() As String) As String
        ' Each spec is split on colons into uid, type and an optional alias; for example
        ' "tCode:16:Code" gives item tCode of type 16 bound to data source Code.
        Dim It = pItems.Select(Function(s) s.Split(":"c))
        ' Only specs with an alias get a user data source of type 0 and a databind; "1:4" gives
        ' item 1 of type 4 with an empty specific element.
        Return (<Application><forms><action type="add"><form uid=<%= pUid %> FormType=<%= pType %>>
                    <datasources><userdatasources><action type="add"><%= From p In It Where p.Length > 2 Select <datasource uid=<%= p(2) %> type="0"/> %></action></userdatasources></datasources>
                    <items><action type="add"><%= From p In It Select <item uid=<%= p(0) %> type=<%= p(1) %>><specific><%= If(p.Length > 2, <databind databound="1" alias=<%= p(2) %>/>, Nothing) %></specific></item> %></action></items>
                </form></action></forms></Application>).ToString
    End Function

    ''' <summary>What an action writes to the console (the stand-in's status bar and message box).</summary>
    Shared Function Out(pAction As Action) As String
        ' Console output goes to a StringWriter during the action and is restored in Finally even
        ' if the action throws; in that case the exception is passed on and nothing is returned.
        Dim W As New IO.StringWriter, Old = Console.Out
        Console.SetOut(W)
        Try
            pAction()
        Finally
            Console.SetOut(Old)
        End Try
        Return W.ToString
    End Function

    ''' <summary>
    ''' pFormUID is ignored: each call loads the same XML and returns the same uid, so one EvForm
    ''' always stands for one form.
    ''' </summary>
    Public Overrides Function Load(Optional pFormUID As String = "") As String
        SBOTools.SBOapp.LoadBatchActions(Xml)
        Return Uid
    End Function
    Public Overrides Sub ItemEvent(ByRef pEvent As Object, ByRef pBubbleEvent As Boolean)
        Log.Add("I " & pEvent.EventType.ToString & " " & pEvent.ItemUID & " " & pEvent.BeforeAction)
    End Sub
    Public Overrides Sub FormDataEvent(ByRef BusinessObjectInfo As Object, ByRef BubbleEvent As Boolean)
        Log.Add("D " & BusinessObjectInfo.EventType.ToString & " " & BusinessObjectInfo.ItemUID & " " & BusinessObjectInfo.BeforeAction)
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As Object, ByRef BubbleEvent As Boolean)
        Log.Add("M " & pVal.MenuUID & " " & pVal.BeforeAction)
    End Sub
    Public Overrides Sub RightClickEvent(ByRef eventInfo As Object, ByRef BubbleEvent As Boolean)
        Log.Add("R " & eventInfo.ItemUID & " " & eventInfo.BeforeAction)
    End Sub
    ''' <summary>
    ''' Only the item uid is logged; the column and row are ignored.
    ''' </summary>
    Public Overrides Sub PickerEvent(pItemUID As String, pColUID As String, pRowUID As String)
        Log.Add("P " & pItemUID)
    End Sub
End Class
