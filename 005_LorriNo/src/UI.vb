' Routes the UI API's item, menu and right-click events to the wrapped form objects registered in
' the shared Forms.htForms table, keyed by form unique ID. Item events are looked up by the
' event's FormUID, while menu and right-click events go to whichever registered form is currently
' active. For forms flagged AutoManaged, the handlers add default behaviour on top of each form's
' own handler: save or close on button "1", search in find mode, new-record clearing and record
' browsing. Forms.Add must run for a form before any of this reaches it. The Forms and Menus
' helpers load forms from XML, fit form size to items and create or replace menu entries.
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Collections
Imports ObsaTix.Objets

Partial Public Class SBOTools

    Partial Public Class UI

#Region "EVENTS"

        ''' <summary>
        ''' Handles every item event. On before-action events the form's own ItemEvent runs first,
        ''' so it can cancel through BubbleEvent before any built-in handling. On after-action
        ''' events the picker, choose-from-list and auto-manage handling come first, and the form's
        ''' handler runs after them. Errors inside the body go to the status bar. The outer catch
        ''' shows a message box for anything that escapes.
        ''' </summary>
        Private Shared Sub SBOapp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBOApp.ItemEvent
            Try

                Dim _Form As clsSBOForms
                Dim oItms As SAPbouiCOM.Items

                ' Pick is set anew on each call. It turns False only on the after-action picker
                ' click, which needs no further picker handling here.
                Dim Pick As Boolean = True

                Try
                    ' Events for forms not registered through Forms.Add are ignored entirely.
                    If Forms.htForms.ContainsKey(FormUID) Then

                        _Form = Forms.htForms.Item(FormUID)
                        oItms = _Form.SBOForm.Items

                        If pVal.BeforeAction Then
                            _Form.ItemEvent(pVal, BubbleEvent)
                            ' A picker click is recorded on the form only when no handler
                            ' cancelled it, and it is acted on later, when the form is
                            ' reactivated.
                            If Pick Then
                                If BubbleEvent Then
                                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_PICKER_CLICKED Then
                                        With _Form
                                            .PickerClicked = True
                                            .PickerClicked_ItemUID = pVal.ItemUID
                                            .PickerClicked_ColUID = pVal.ColUID
                                            .PickerClicked_Row = pVal.Row
                                        End With
                                    End If
                                End If
                            End If
                        Else

                            If Pick Then
                                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_PICKER_CLICKED Then
                                    Pick = False
                                ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE Then
                                    ' The pending picker click is completed when the form becomes
                                    ' active again after the picker closes. Then PickerEvent
                                    ' receives the stored item, column and row, and the flag is
                                    ' reset so the click is processed only once.
                                    If _Form.PickerClicked Then
                                        With _Form
                                            Try
                                                Dim _SBOItem As Object = oItms.Item(.PickerClicked_ItemUID).Specific
                                                ' An item bound with an empty table name is bound to
                                                ' a user data source. Its displayed value is copied
                                                ' into that source so the source matches what the
                                                ' picker put on screen. Any failure here is
                                                ' swallowed, so PickerEvent still runs.
                                                If _SBOItem.DataBind.DataBound AndAlso (_SBOItem.DataBind.TableName = "") Then
                                                    _Form.SBOForm.DataSources.UserDataSources.Item(_SBOItem.DataBind.Alias).ValueEx = _SBOItem.Value
                                                End If
                                            Catch ex As Exception
                                            End Try
                                            .PickerEvent(.PickerClicked_ItemUID, .PickerClicked_ColUID, .PickerClicked_Row)
                                            .PickerClicked = False
                                        End With
                                    End If
                                End If
                            End If

                            ' Choose-from-list results are handled centrally only for forms
                            ' registered with pCFLAutoManaged set.
                            If _Form.CFLAutoManaged AndAlso pVal.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST Then
                                ManageCFLEvent(pVal)
                            End If
                            If pVal.BeforeAction = False Then
                                _Form.ItemEvent(pVal, BubbleEvent)
                            End If
                        End If

                        If _Form.AutoManaged Then
                            If pVal.BeforeAction AndAlso BubbleEvent Then
                                ' Button "1" is the one whose action depends on the form mode: in
                                ' OK mode it closes the form, in add/edit/update mode it saves,
                                ' and in find mode it searches.
                                If pVal.ItemUID = "1" AndAlso pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                                    Select Case _Form.SBOForm.Mode
                                        Case SAPbouiCOM.BoFormMode.fm_OK_MODE
                                            _Form.Close()
                                        Case SAPbouiCOM.BoFormMode.fm_ADD_MODE, SAPbouiCOM.BoFormMode.fm_EDIT_MODE, SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                            If _Form.AutoManage.AutoSave Then
                                                ' Save returning 0 counts as success: the key field
                                                ' loses focus, is disabled and the form goes to OK
                                                ' mode. Any other value cancels the click and
                                                ' throws. The inner catch then shows LastErrorString
                                                ' if set, otherwise the company's last error
                                                ' description.
                                                If _Form.AutoManage.Save = 0 Then
                                                    oItms.Item(_Form.AutoManage.KeyField_ItemName).Specific.Active = False
                                                    _Form.SBOForm.Items.Item(_Form.AutoManage.KeyField_ItemName).Enabled = False
                                                    _Form.SBOForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                                                Else
                                                    BubbleEvent = False
                                                    If LastErrorString <> "" Then Throw New Exception(LastErrorString)
                                                    Throw New Exception(SBOcomp.GetLastErrorDescription)
                                                End If
                                            End If
                                        Case SAPbouiCOM.BoFormMode.fm_VIEW_MODE
                                        Case SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                            If _Form.AutoManage.AutoSearch Then
                                                _Form.AutoManage.Search()
                                            End If
                                    End Select
                                End If
                            ElseIf Not pVal.BeforeAction Then
                                If BubbleEvent Then
                                    Select Case pVal.EventType
                                        Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                                            If pVal.ItemUID = "1" Then
                                                Select Case _Form.SBOForm.Mode
                                                    Case SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                                        'Recherche auto selon la valeur de la zone principale
                                                        If SboActiveForm.UniqueID = FormUID Then
                                                            If _Form.AutoManage.AutoSearch Then
                                                                Dim _sKeyValue As String = CType(_Form.SBOForm.Items.Item(_Form.AutoManage.KeyField_ItemName).Specific, SAPbouiCOM.EditText).Value
                                                                ' An empty key value does not load anything and only
                                                                ' shows a medium-length status-bar error naming the
                                                                ' form title, product name and form type.
                                                                If _sKeyValue <> "" Then
                                                                    _Form.AutoManage.Load(_sKeyValue)
                                                                Else
                                                                    SetStatusBarMessage("Aucun enregistrement concordant trouvé  '" & _Form.SBOForm.Title & "' (" & My.Application.Info.ProductName & "." & _Form.SBOForm.TypeEx & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                                                End If
                                                            End If
                                                        End If
                                                End Select
                                            End If
                                        Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE
                                            ' When the form regains focus in find mode with the
                                            ' key field active, the record matching that field is
                                            ' loaded. Browse menus are re-enabled on every
                                            ' activation according to AutoBrowse.
                                            If _Form.AutoManage.AutoSearch AndAlso _Form.SBOForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                                                If _Form.SBOForm.ActiveItem = _Form.AutoManage.KeyField_ItemName Then
                                                    _Form.AutoManage.Load(CType(_Form.SBOForm.Items.Item(_Form.AutoManage.KeyField_ItemName).Specific, SAPbouiCOM.EditText).Value)
                                                End If
                                            End If
                                            _Form.AutoManage.EnableBrowseMenus(_Form.AutoManage.AutoBrowse)
                                    End Select
                                End If
                            End If
                        End If

                    End If
                Catch ex As Exception
                    ' pVal is still readable in this handler, so the message reports the form
                    ' type, form UID, item UID and event type along with the stack trace.
                    SetStatusBarMessage(My.Application.Info.ProductName & " : SBOapp_ItemEvent : " & ex.Message & " (Détails: FormType=" & pVal.FormTypeEx.ToString & ",FormUID=" & _
                                        pVal.FormUID.ToString & ",ItemUID=" & pVal.ItemUID.ToString & ",Evt=" & pVal.EventType.ToString & " " & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium)
                End Try
            Catch ex As Exception
                MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical, "Exception SBOTOOLS")
            End Try
        End Sub

        ''' <summary>
        ''' Handles menu events for the active registered form. The form's own MenuEvent runs first,
        ''' and the default behaviour for auto-managed forms runs only before the action and only if
        ''' nothing cancelled it.
        ''' </summary>
        Private Shared Sub SBOApp_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles SBOApp.MenuEvent
            Try

                Dim _Form As clsSBOForms
                Dim _FormUID As String

                Try

                    ' If reading the active form fails, that is treated the same as having no
                    ' active form and the event is left alone.
                    Try
                        If SboActiveForm Is Nothing Then Exit Sub
                    Catch ex As Exception
                        Exit Sub
                    End Try

                    _FormUID = SboActiveForm.UniqueID
                    If Forms.htForms.ContainsKey(_FormUID) Then

                        _Form = Forms.htForms.Item(_FormUID)

                        _Form.MenuEvent(pVal, BubbleEvent)

                        If _Form.AutoManaged Then
                            If pVal.BeforeAction Then
                                If BubbleEvent Then
                                    Select Case pVal.MenuUID
                                        Case "1282", "1281" ' Creation de document
                                            ' With AutoNew, the form is cleared and the key field
                                            ' is enabled again, because a successful save disables
                                            ' it.
                                            If _Form.AutoManage.AutoNew Then
                                                _Form.AutoManage.Clear()
                                                _Form.SBOForm.Items.Item(_Form.AutoManage.KeyField_ItemName).Enabled = True
                                            End If
                                        ' These menu UIDs map to MoveFirst, MovePrevious, MoveNext
                                        ' and MoveLast, and act only when AutoBrowse is on.
                                        Case "1290"
                                            If _Form.AutoManage.AutoBrowse Then _Form.AutoManage.MoveFirst()
                                        Case "1289"
                                            If _Form.AutoManage.AutoBrowse Then _Form.AutoManage.MovePrevious()
                                        Case "1288"
                                            If _Form.AutoManage.AutoBrowse Then _Form.AutoManage.MoveNext()
                                        Case "1291"
                                            If _Form.AutoManage.AutoBrowse Then _Form.AutoManage.MoveLast()
                                    End Select
                                End If
                            End If
                        End If

                    End If
                Catch ex As Exception
                    SetStatusBarMessage(My.Application.Info.ProductName & " : SBOApp_MenuEvent : " & ex.Message & ex.StackTrace)
                End Try
            Catch ex As Exception
                MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical, "Exception SBOTOOLS")
            End Try
        End Sub

        ''' <summary>
        ''' Passes right-click context menu events to the active registered form. Errors here go
        ''' only to a message box, not to the status bar.
        ''' </summary>
        Private Shared Sub SBOApp_RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean) Handles SBOApp.RightClickEvent
            Try

                Dim _Form As clsSBOForms
                Dim _FormUID As String

                Try
                    If SboActiveForm Is Nothing Then Exit Sub
                Catch ex As Exception
                    Exit Sub
                End Try

                _FormUID = SboActiveForm.UniqueID
                If Forms.htForms.ContainsKey(_FormUID) Then
                    _Form = Forms.htForms.Item(_FormUID)
                    _Form.RightClickEvent(eventInfo, BubbleEvent)
                End If
            Catch ex As Exception
                MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical, "Exception SBOTOOLS")
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Registry and helpers for wrapped forms. htForms maps each form unique ID to its
        ''' clsSBOForms object and is read by all three event handlers above.
        ''' </summary>
        Public Class Forms

            Public Shared htForms As New Hashtable

            Public Shared Sub Add(ByVal pForm As clsSBOForms, Optional ByVal pAutoAddEvents As Boolean = True, Optional ByVal pCFLAutoManaged As Boolean = False, Optional ByVal pAutoManageUserTable As String = "", Optional ByVal pAutoManageUserTableKeyField As String = "Code")
                'Generate the form unique ID
                Dim _FormUID = pForm.Load("")
                'Set SBO Form Object
                pForm.SBOForm = SBOTools.UI.SBOApp.Forms.Item(_FormUID)
                'Set CFL AutoHandler
                pForm.CFLAutoManaged = pCFLAutoManaged
                'Set AutoManage Status
                If pAutoManageUserTable <> "" Then
                    pForm.AutoManage = New clsSBOForms.clsAutoManage(pForm, pAutoManageUserTable.Replace("@", "").Replace("[", "").Replace("]", ""), pAutoManageUserTableKeyField)
                    pForm.AutoManaged = True
                End If
                'Add to the forms collection
                htForms.Add(_FormUID, pForm)
                'Add the event filters only once per form type (TypeEx)
                If pAutoAddEvents Then
                    ' A Static local persists across calls, so each TypeEx is processed at most
                    ' once for the whole process. The type is recorded even when no filter was
                    ' added, so it is not looked at again.
                    Static htFormsTypes As New Hashtable
                    Dim _FormTypeEx = pForm.SBOForm.TypeEx
                    If Not htFormsTypes.ContainsKey(_FormTypeEx) Then
                        Dim _EventFilters As SAPbouiCOM.EventFilters = SBOTools.UI.SBOApp.GetFilter
                        ' A new all-events filter for this form type is added only when the
                        ' current filter collection already holds more than one entry.
                        If _EventFilters.Count > 1 Then
                            Dim _EventFilter As SAPbouiCOM.EventFilter
                            _EventFilter = _EventFilters.Add(SAPbouiCOM.BoEventTypes.et_ALL_EVENTS)
                            _EventFilter.AddEx(_FormTypeEx)
                            SBOTools.UI.SBOApp.SetFilter(_EventFilters)
                        End If
                        htFormsTypes.Add(_FormTypeEx, _FormTypeEx)
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Loads a form definition file, assigns it a UID, applies saved settings and creates
            ''' the form through LoadBatchActions. It returns the UID it used.
            ''' </summary>
            Public Shared Function LoadFromXML(ByVal pXMLFile As String, Optional ByVal pFormUID As String = "") As String

                ' The counter persists across calls and is incremented before use, so generated
                ' UIDs start at suffix 2. For example, FormType "F" gives "F2", then "F3",
                ' whatever form type is loaded.
                Static _SeqNumber As Integer = 1

                Dim _xmldoc As New XmlDocument
                ' With no resolver, external references in the file are not fetched during Load.
                _xmldoc.XmlResolver = Nothing
                Dim _FormUID As String = pFormUID

                Dim _XMLFileName As String = pXMLFile
                ' A bare file name without a backslash is resolved against the application folder.
                ' Any path containing a backslash is used as given.
                If Not _XMLFileName.Contains("\") Then _XMLFileName = AppPath(True) & _XMLFileName

                _xmldoc.Load(_XMLFileName)

                ' A fixed absolute image folder inside the markup is rewritten to the application
                ' folder, so image references in the form definition point at the running
                ' application's folder.
                _xmldoc.InnerXml = StrCleanInnerXML(_xmldoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath(True)), False)

                _SeqNumber += 1

                ' A caller-supplied UID is used as is. Otherwise the UID is built from the
                ' FormType attribute, which must be present or Value throws on a null node.
                If _FormUID = "" Then
                    Dim _FormType As String = _xmldoc.SelectSingleNode("/Application/forms/action/form/@FormType").Value
                    _FormUID = _FormType & _SeqNumber.ToString
                End If

                _xmldoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = _FormUID

                FormXMLLoadSettings(My.Application.Info.ProductName, _xmldoc, True, False, "")
                SBOApp.LoadBatchActions(StrCleanInnerXML(_xmldoc.InnerXml, False))
                Return _FormUID
            End Function

            ''' <summary>
            ''' Linear scan of the form's items by index that stops at the first UniqueID match. A
            ''' form with no items returns False.
            ''' </summary>
            Public Shared Function ExistsItem(ByVal pForm As SAPbouiCOM.Form, ByVal pItemUID As String) As Boolean
                Dim _Found As Boolean = False
                Dim _i As Integer = 0
                Dim _Items As Integer = pForm.Items.Count
                'Recherche l'item
                While Not _Found AndAlso _i < _Items
                    _Found = (pForm.Items.Item(_i).UniqueID = pItemUID)
                    _i = _i + 1
                End While
                Return _Found
            End Function

            ''' <summary>
            ''' Computes the furthest bottom edge (top+height) and right edge (left+width) over all
            ''' non-picture items in the form's current XML, and raises MaxHeight/MaxWidth when the
            ''' client area is smaller. For example, an item at top 20 with height 15 and another at
            ''' left 10 with width 100 give 35 and 110.
            ''' </summary>
            Public Shared Sub CorrigeFormSize(ByRef pForm As SAPbouiCOM.Form)

                Dim _xmlDoc As New XmlDocument
                Dim _MaxHeight As Integer = 0
                Dim _MaxWidth As Integer = 0
                Dim _NodeHeight As Integer
                Dim _NodeWidth As Integer

                ' Update is called first, so GetAsXML reflects the current item layout.
                pForm.Update()
                _xmlDoc.InnerXml = StrCleanInnerXML(pForm.GetAsXML, False)

                For Each _xmlNode As XmlNode In _xmlDoc.SelectSingleNode("/Application/forms/action/form/items/action").ChildNodes
                    'Ajustement form Size
                    If CInt(_xmlNode.Attributes("type").Value) <> SAPbouiCOM.BoFormItemTypes.it_PICTURE Then
                        _NodeHeight = CInt(_xmlNode.Attributes("top").Value) + CInt(_xmlNode.Attributes("height").Value)
                        _NodeWidth = CInt(_xmlNode.Attributes("left").Value) + CInt(_xmlNode.Attributes("width").Value)
                        If _MaxHeight < _NodeHeight Then _MaxHeight = _NodeHeight
                        If _MaxWidth < _NodeWidth Then _MaxWidth = _NodeWidth
                    End If
                Next _xmlNode

                ' The maxima are only ever raised here, never lowered, and only when the client
                ' area is smaller than the item extent.
                If pForm.ClientHeight < _MaxHeight Then pForm.MaxHeight = _MaxHeight
                If pForm.ClientWidth < _MaxWidth Then pForm.MaxWidth = _MaxWidth

            End Sub

            ''' <summary>
            ''' The maxima are first pinned to the current client size, then the form is resized,
            ''' then CorrigeFormSize raises them again if items extend beyond the client area.
            ''' </summary>
            Public Shared Sub Resize(ByVal pform As SAPbouiCOM.Form, ByVal pHeight As Integer, ByVal pWidth As Integer)
                pform.MaxHeight = pform.ClientHeight
                pform.MaxWidth = pform.ClientWidth
                pform.Resize(pHeight, pWidth)
                CorrigeFormSize(pform)
            End Sub

        End Class

        Partial Public Class Menus

            ''' <summary>
            ''' Builds creation parameters from the arguments and defers to AddEx for the existence
            ''' check, replacement and retry. An image is set only when a name is given, and a
            ''' Nothing parent returns Nothing without creating anything.
            ''' </summary>
            Public Shared Function Add(ByVal pParentMenu As SAPbouiCOM.Menus _
                                       , ByVal pMenuUID As String _
                                       , ByVal pMenuString As String _
                                       , ByVal pType As SAPbouiCOM.BoMenuType _
                                       , Optional ByVal pPosition As Integer = 0 _
                                       , Optional ByVal pRemoveIfExists As Boolean = True _
                                       , Optional ByVal pNoCheckIfExists As Boolean = False _
                                       , Optional ByVal pImageName As String = "") As SAPbouiCOM.MenuItem
                If pParentMenu Is Nothing Then Return Nothing
                Dim oCreationPackage As SAPbouiCOM.MenuCreationParams
                oCreationPackage = CType(SBOTools.UI.SBOApp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams), SAPbouiCOM.MenuCreationParams)
                oCreationPackage.UniqueID = pMenuUID
                oCreationPackage.String = pMenuString
                oCreationPackage.Type = pType
                oCreationPackage.Position = pPosition
                If pImageName <> String.Empty Then oCreationPackage.Image = pImageName
                Return AddEx(pParentMenu, oCreationPackage, pRemoveIfExists, pNoCheckIfExists)
            End Function

            Public Shared Function AddEx(ByVal pParentMenu As SAPbouiCOM.Menus _
                                         , ByVal pMenuItemParams As SAPbouiCOM.MenuCreationParams _
                                         , Optional ByVal pRemoveIfExists As Boolean = True _
                                         , Optional ByVal pNoCheckIfExists As Boolean = False) As SAPbouiCOM.MenuItem
                If pParentMenu Is Nothing Then Return Nothing
                Dim _MenuItem As SAPbouiCOM.MenuItem
                Dim _MenuExists As Boolean = False
                ' With pNoCheckIfExists the lookup is skipped and the menu is assumed absent, so
                ' AddEx goes straight to adding it.
                If Not pNoCheckIfExists Then
                    _MenuExists = Exists(pParentMenu, pMenuItemParams.UniqueID)
                End If
                ' An existing entry is either removed and recreated (pRemoveIfExists) or returned
                ' unchanged from the parent without applying the new parameters.
                If _MenuExists Then
                    If pRemoveIfExists Then
                        RemoveEx(pParentMenu, pMenuItemParams.UniqueID)
                        _MenuExists = False
                    End If
                End If
                If Not _MenuExists Then
                    Try
                        _MenuItem = pParentMenu.AddEx(pMenuItemParams)
                    Catch ex As Exception
                        ' A failed add whose message contains this text is treated as a duplicate
                        ' ID: the entry is removed when allowed and the add is retried once. Any
                        ' error from the retry, and every other error, propagates to the caller.
                        If ex.Message.Contains("Addition has failed  [66000-5]") Then  'Already existing ID
                            If pRemoveIfExists Then RemoveEx(pParentMenu, pMenuItemParams.UniqueID)
                            _MenuItem = pParentMenu.AddEx(pMenuItemParams)
                        Else
                            Throw
                        End If

                    End Try

                Else
                    Return pParentMenu.Item(pMenuItemParams.UniqueID)
                End If
                Return _MenuItem
            End Function

            ''' <summary>
            ''' Removes the entry only when the parent exists and contains the UID, so a missing
            ''' menu is not an error.
            ''' </summary>
            Public Shared Sub RemoveIfExists(ByVal pParentMenu As SAPbouiCOM.Menus, ByVal pMenuUID As String)
                If pParentMenu Is Nothing Then Exit Sub
                If Exists(pParentMenu, pMenuUID) Then
                    RemoveEx(pParentMenu, pMenuUID)
                End If
            End Sub

            Public Shared Sub RemoveEx(ByVal pParentMenu As SAPbouiCOM.Menus, ByVal pMenuUID As String)
                pParentMenu.RemoveEx(pMenuUID)
            End Sub

            Public Shared Sub Remove(ByVal pParentMenu As SAPbouiCOM.Menus, ByVal pMenu As SAPbouiCOM.MenuItem)
                RemoveEx(pParentMenu, pMenu.UID)
            End Sub

            ''' <summary>
            ''' A Nothing parent counts as not containing the menu.
            ''' </summary>
            Public Shared Function Exists(ByVal pParentMenu As SAPbouiCOM.Menus, ByVal pMenuUID As String) As Boolean
                If pParentMenu Is Nothing Then Return False
                Return pParentMenu.Exists(pMenuUID)
            End Function

        End Class

    End Class

End Class
