' Provides a base class for SAPbouiCOM forms, plus a nested helper that ties a form's user data
' sources to a user-defined table through SAPbobsCOM. Each data source UID is matched to a table
' column: "Code" and "Name" go to the table's own Code and Name, and any other UID goes to the
' user field "U_" plus the UID. UIDs with no such field are skipped. Load reads a record into the
' data sources, Save writes them back as an Add or an Update, Clear blanks them, and the Move
' methods find a neighbouring key by SQL and pass it to Load. Search builds a formatted-search
' query from the form's bound items and opens the picker of the key item. Subclasses implement the
' event handlers, and Close and Remove drop the form from the shared htForms table by FormUID.
Imports SAPbouiCOM
Imports ObsaTix.Objets

Public MustInherit Class clsSBOForms
    Friend Shared cptForm As Integer
    Public SBOForm As SAPbouiCOM.Form
    ''' <summary>
    ''' Key of this form in SBOTools.UI.Forms.htForms, which Remove uses to drop the entry.
    ''' </summary>
    Public FormUID As String

    ''' <summary>
    ''' Copies data between the UserDataSources of MyForm.SBOForm and the rows of the user table
    ''' named by UserTable, identifying a row by the data source whose UID is KeyField.
    ''' </summary>
    Public Class clsAutoManage
        Public MyForm As clsSBOForms
        ''' <summary>
        ''' KeyField "Code" means the table's Code column. Any other value means the column "U_"
        ''' &amp; KeyField, which must be unique enough that a lookup returns the wanted row.
        ''' KeyField_ItemName starts empty and is filled by CheckKeyField_ItemName with the UID of
        ''' the item bound to KeyField.
        ''' </summary>
        Public UserTable As String, KeyField As String = "Code", KeyField_ItemName As String = "", CodeAuto As Boolean = True, NameAuto As Boolean = True, AutoSave As Boolean = True, AutoNew As Boolean = True, AutoSearch As Boolean = True, AutoBrowse As Boolean = True
        Public FormType As String = ""
        ''' <summary>
        ''' Cache of the table's DI field names (such as "U_Qty"), used as a set so Save, Load and
        ''' CheckSearchQuery can skip data sources that have no matching column.
        ''' </summary>
        Private htChampsTable As Hashtable

        ''' <summary>
        ''' Builds the cache only on the first call, so later changes to the table's fields are not
        ''' seen for the life of this object.
        ''' </summary>
        Private Sub CheckhtChampsTable()

            Dim oUserTable As SAPbobsCOM.UserTable
            oUserTable = SBOTools.SBOcomp.UserTables.Item(UserTable)

            Dim oFields As SAPbobsCOM.Fields
            oFields = oUserTable.UserFields.Fields

            If htChampsTable Is Nothing Then
                htChampsTable = New Hashtable

                Dim i As Integer
                For i = 0 To oFields.Count - 1
                    htChampsTable.Add(oFields.Item(i).Name, oFields.Item(i).Name)
                Next
            End If
        End Sub

        ''' <summary>
        ''' FormType feeds the saved search query name and the messages. CheckKeyField_ItemName
        ''' throws when no edit or combo item is bound to KeyField, so construction fails on such a
        ''' form. After that, the four browse menus are enabled.
        ''' </summary>
        Public Sub New(pMyForm As clsSBOForms, pUserTable As String, Optional pKeyField As String = "Code")

            MyForm = pMyForm
            FormType = pMyForm.SBOForm.TypeEx

            UserTable = pUserTable
            KeyField = pKeyField
            CheckKeyField_ItemName()
            EnableBrowseMenus(True)
        End Sub
        ''' <summary>
        ''' Returns the DI Add/Update return code. Returns -1, after rolling back its own
        ''' transaction, when Code is empty and CodeAuto is off. An exception also rolls back its
        ''' own transaction before it is thrown on.
        ''' </summary>
        Public Function Save() As Integer

            Dim oForm As SAPbouiCOM.Form, oDatasources As SAPbouiCOM.UserDataSources
            oForm = MyForm.SBOForm
            oDatasources = oForm.DataSources.UserDataSources

            Dim oUserTable As SAPbobsCOM.UserTable
            oUserTable = SBOTools.SBOcomp.UserTables.Item(UserTable)

            Dim oFields As SAPbobsCOM.Fields
            oFields = oUserTable.UserFields.Fields

            Dim bInTransaction As Boolean
            ' If a transaction is already open, the caller owns it, and Save neither commits it
            ' nor rolls it back.
            bInTransaction = SBOTools.SBOcomp.InTransaction
            If bInTransaction = False Then SBOTools.StartTransaction()

            Try
                SBOTools.LastErrorString = ""
                Dim bAdd As Boolean

                bAdd = False

                ' With Code as the key, GetByKey on the data source value both positions the table
                ' object and decides between Update (found) and Add (not found).
                If KeyField = "Code" Then
                    bAdd = oUserTable.GetByKey(oDatasources.Item(KeyField).ValueEx)
                    If bAdd = False Then
                        'On Regarde si l'id n'est pas renseigné 
                        oUserTable.Code = oDatasources.Item("Code").ValueEx
                        If oUserTable.Code = "" Then
                            If CodeAuto Then
                                ' The next code is the largest numeric Code plus 1, padded to 8
                                ' digits: a largest Code of 41 gives "00000042". It is written
                                ' back to the data source so the form shows it. Every existing
                                ' Code must convert to INT for this query to succeed.
                                oUserTable.Code = Format(CInt(SBOTools.GetSelect("SELECT ISNULL(MAX(CAST(Code AS INT)),0)+1  FROM [@" & UserTable & "]")), "00000000")
                                oDatasources.Item("Code").ValueEx = oUserTable.Code
                            Else
                                If bInTransaction = False Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                SBOTools.LastErrorString = KeyField & " non renseigné."
                                Return -1
                            End If

                        End If
                    End If
                Else
                    ' With a user-field key, the row's Code is looked up by the field value. An
                    ' empty result means no row, so the record is added.
                    Dim sCode As String = SBOTools.GetSelect("SELECT Code FROM [@" & UserTable & "] WHERE [U_" & KeyField & "]='" & StrClean(oDatasources.Item(KeyField).ValueEx, False) & "'")
                    If sCode <> "" Then
                        bAdd = oUserTable.GetByKey(sCode)
                    Else
                        bAdd = False
                    End If

                    If bAdd = False Then
                        ' A new code is generated here whenever no row matches, whatever CodeAuto
                        ' holds.
                        sCode = Format(CInt(SBOTools.GetSelect("SELECT ISNULL(MAX(CAST(Code AS INT)),0)+1  FROM [@" & UserTable & "]")), "00000000")
                        oUserTable.Code = sCode
                    End If
                End If
                CheckhtChampsTable()
                Dim sVal As String, sChampsSBO As String
                Dim sChamps As String
                Dim k As Integer
                ' Every data source is copied onto the table object. "Name" goes to Name, date
                ' sources are converted with DStr2Date, and any UID without a matching "U_" field
                ' is ignored.
                For k = 0 To oDatasources.Count - 1
                    sChamps = oDatasources.Item(k).UID
                    sVal = oDatasources.Item(k).ValueEx

                    If sChamps = "Name" Then
                        oUserTable.Name = sVal
                    Else
                        sChampsSBO = "U_" & sChamps
                        If htChampsTable.ContainsKey(sChampsSBO) Then
                            If oDatasources.Item(k).DataType = BoDataType.dt_DATE Then
                                oFields.Item(sChampsSBO).Value = SBOTools.DStr2Date(sVal)
                            Else
                                oFields.Item(sChampsSBO).Value = sVal
                            End If
                        End If
                    End If

                Next

                ' With NameAuto set, an empty Name takes the Code, so a new auto-coded record gets
                ' Name "00000042".
                If oUserTable.Name = "" Then
                    If NameAuto Then oUserTable.Name = oUserTable.Code
                End If

                Dim lRetCode As Integer
                ' bAdd is True when the record was found, so True leads to Update and False to
                ' Add.
                If bAdd Then
                    lRetCode = oUserTable.Update
                Else
                    lRetCode = oUserTable.Add
                End If


                ' The commit runs whatever lRetCode holds. Callers read the return code (0 means
                ' success in the DI API) and LastErrorString.
                If bInTransaction = False Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                Return lRetCode
            Catch ex As Exception
                ' The transaction opened here is rolled back before the error goes on to the caller.
                If bInTransaction = False AndAlso SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Sets the numeric data source types to 0 and all others to an empty string. An error on
        ''' one data source is swallowed so the rest are still cleared. The form mode is left
        ''' unchanged.
        ''' </summary>
        Public Sub Clear()
            Dim oDatasources As SAPbouiCOM.UserDataSources
            oDatasources = MyForm.SBOForm.DataSources.UserDataSources


            Dim oUserdatasource As SAPbouiCOM.UserDataSource
            Dim lId As Integer, e As Exception
            For lId = 0 To oDatasources.Count - 1
                Try
                    oUserdatasource = oDatasources.Item(lId)
                    Select Case oUserdatasource.DataType
                        Case SAPbouiCOM.BoDataType.dt_LONG_NUMBER, SAPbouiCOM.BoDataType.dt_QUANTITY, SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, SAPbouiCOM.BoDataType.dt_PRICE, SAPbouiCOM.BoDataType.dt_PERCENT, SAPbouiCOM.BoDataType.dt_MEASURE, SAPbouiCOM.BoDataType.dt_SUM, SAPbouiCOM.BoDataType.dt_RATE
                            oUserdatasource.ValueEx = 0
                        Case Else
                            oUserdatasource.ValueEx = ""
                    End Select
                Catch e
                End Try
            Next

        End Sub

        ''' <summary>
        ''' Returns False when any single field failed to convert. Those fields keep their earlier
        ''' values, and the rest are still loaded. It throws when the record cannot be found.
        ''' </summary>
        Public Function Load(Optional ByVal pKeyVal As String = "") As Boolean

            Dim oForm As SAPbouiCOM.Form = MyForm.SBOForm
            Dim oDatasources As SAPbouiCOM.UserDataSources
            oDatasources = oForm.DataSources.UserDataSources

            Dim oUserTable As SAPbobsCOM.UserTable
            oUserTable = SBOTools.SBOcomp.UserTables.Item(UserTable)

            Dim oFields As SAPbobsCOM.Fields
            oFields = oUserTable.UserFields.Fields

            Dim bRetCode As Boolean = True, sKeyVal As String
            sKeyVal = pKeyVal
            ' An empty pKeyVal means reloading whatever key the form currently shows.
            If sKeyVal = "" Then
                sKeyVal = oDatasources.Item(KeyField).ValueEx
            End If


            ' A user-field key is turned into the row's Code. No match gives an empty string,
            ' which makes GetByKey fail and the exception below fire.
            If KeyField <> "Code" Then sKeyVal = SBOTools.GetSelect("SELECT Code FROM [@" & UserTable & "] WHERE [U_" & KeyField & "]='" & StrClean(sKeyVal, False) & "'")

            If oUserTable.GetByKey(sKeyVal) = False Then
                Throw New Exception("Impossible d'accéder à l'enregistrement " & sKeyVal & " : " & SBOTools.SBOcomp.GetLastErrorDescription())
            End If

            CheckhtChampsTable()

            Dim oDatasource As SAPbouiCOM.UserDataSource
            Dim sChamps As String
            Dim sVal As String, i As Integer
            ' The form stays frozen while every data source is filled. It is released only after
            ' OnAutoManageLoad, so that override runs while the form is still frozen.
            oForm.Freeze(True)
            For i = 0 To oDatasources.Count - 1
                oDatasource = oDatasources.Item(i)
                sChamps = oDatasource.UID
                If sChamps = "Code" Then
                    oDatasource.ValueEx = oUserTable.Code
                ElseIf sChamps = "Name" Then
                    oDatasource.ValueEx = oUserTable.Name
                Else
                    sChamps = "U_" & sChamps
                    If htChampsTable.ContainsKey(sChamps) Then
                        sVal = ""
                        Try
                            sVal = oFields.Item(sChamps).Value
                            Select Case oDatasource.DataType
                                Case BoDataType.dt_DATE
                                    If sVal = "00:00:00" Then
                                        'Date Non renseignée: on met vide dans le DS
                                        oDatasource.ValueEx = ""
                                    Else
                                        oDatasource.ValueEx = SBOTools.Date2Str(sVal)
                                    End If
                                Case SAPbouiCOM.BoDataType.dt_LONG_NUMBER, SAPbouiCOM.BoDataType.dt_QUANTITY, SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, SAPbouiCOM.BoDataType.dt_PRICE, SAPbouiCOM.BoDataType.dt_PERCENT, SAPbouiCOM.BoDataType.dt_MEASURE, SAPbouiCOM.BoDataType.dt_SUM, SAPbouiCOM.BoDataType.dt_RATE
                                    ' Str writes a period as the decimal separator and puts a
                                    ' leading space before non-negative numbers, which Trim
                                    ' removes. For example, 12.5 becomes " 12.5" and then "12.5".
                                    sVal = Trim(Str(xVal(sVal)))
                                    oDatasource.ValueEx = sVal
                                Case Else
                                    oDatasource.ValueEx = sVal
                            End Select
                        Catch ex As Exception
                            SBOTools.LastErrorString = ex.Message
                            SBOTools.LastErrorSource = ex.StackTrace
                            SBOTools.SetStatusBarMessage(My.Application.Info.ProductName & " : " & FormType & "." & sChamps & "='" & sVal & "' : " & ex.Message & ex.StackTrace, CType(20, SAPbouiCOM.BoMessageTime), True)
                            bRetCode = False
                        End Try
                    End If


                End If
            Next

            ' Setting OK mode makes the freshly loaded record read as unchanged, so the form does
            ' not offer an update until the user edits something.
            If MyForm.SBOForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                MyForm.SBOForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
            End If
            MyForm.OnAutoManageLoad(bRetCode)
            MyForm.SBOForm.Freeze(False)
            ' The key item loses focus and is then disabled, so the key of a loaded record cannot
            ' be edited. A failure here is only logged and does not change the result.
            Try
                CheckKeyField_ItemName()
                With oForm.Items.Item(KeyField_ItemName)
                    .Specific.Active = False
                    .Enabled = False
                End With
            Catch ex As Exception
                SBOTools.AddLog(My.Application.Info.ProductName & " : " & MyForm.SBOForm.TypeEx & ".AutoManage.Load : " & ex.Message & ex.StackTrace, 2)
            End Try

            Return bRetCode
        End Function
        Private Sub oldSearchAndLoad()

            Dim oDatasources As SAPbouiCOM.UserDataSources
            oDatasources = MyForm.SBOForm.DataSources.UserDataSources

            Dim sQuery As String, sPreQuery As String, sPostQuery As String
            Dim oRecordset As SAPbobsCOM.Recordset, sChamps As String, sVal As String

            Dim oUserTable As SAPbobsCOM.UserTable
            oUserTable = SBOTools.SBOcomp.UserTables.Item(UserTable)

            Dim oFields As SAPbobsCOM.Fields
            oFields = oUserTable.UserFields.Fields

            Dim htChamps As New Hashtable
            Dim i As Integer
            For i = 0 To oFields.Count - 1
                htChamps.Add(oFields.Item(i).Name, oFields.Item(i).Name)
            Next

            sPreQuery = "SELECT Code, "
            sPostQuery = " FROM [@" & UserTable & "] WHERE 1=1 "

            For i = 0 To oDatasources.Count - 1
                sChamps = oDatasources.Item(i).UID
                sVal = oDatasources.Item(i).ValueEx
                sVal = SBOTools.Recherche2SQL(sVal)
                If sChamps = "Code" Then
                    If sVal <> "" Then
                        sPostQuery &= " AND Code LIKE '" & sVal & "'"
                    End If
                ElseIf sChamps = "Name" Then
                    sPreQuery &= "Name, "
                    If sVal <> "" Then
                        sPostQuery &= " AND Name LIKE '" & sVal & "'"
                    End If
                Else
                    sChamps = "U_" & sChamps
                    If htChamps.Contains(sChamps) Then
                        sPreQuery &= "[" & sChamps & "], "
                        If sVal <> "%" Then
                            If sVal <> "" Then
                                sPostQuery &= " AND [" & sChamps & "] LIKE '" & sVal & "'"
                            End If
                        End If
                    End If


                End If
            Next
            sQuery = sPreQuery.Substring(0, sPreQuery.Length - 2) & sPostQuery

            oRecordset = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordset.DoQuery(sQuery)
            If oRecordset.RecordCount = 1 Then
                If KeyField = "Code" Then
                    Load(oRecordset.Fields.Item("Code").Value)
                Else
                    Load(oRecordset.Fields.Item("U_" & KeyField).Value)
                End If
                ObsaTix.Objets.ReleaseComObject(oRecordset)

            ElseIf oRecordset.RecordCount > 1 Then
                ObsaTix.Objets.ReleaseComObject(oRecordset)
                Dim sForm As String = SBOTools.UI.Forms.LoadFromXML("frmSelect.srf", "")

                Dim oFo As SAPbouiCOM.Form
                oFo = SBOTools.SBOforms.Item(sForm)
                oFo.Title = "Recherche " & MyForm.SBOForm.Title

                Dim oGrid As SAPbouiCOM.Grid
                oGrid = oFo.Items.Item("ZeGrid").Specific
                oGrid.DataTable.ExecuteQuery(sQuery)

            Else
                SBOTools.SetStatusBarMessage(My.Application.Info.ProductName & " : " & MyForm.SBOForm.Title & " : Aucun enregistrement trouvé.", CType(5, SAPbouiCOM.BoMessageTime), False)
            End If
        End Sub
        ''' <summary>
        ''' Makes sure the search query for this form type exists. ClickPicker on the key item then
        ''' opens the formatted search attached to that item.
        ''' </summary>
        Public Sub Search()

            Dim sFCQ As String = "Search " & FormType
            Dim oEditText As EditText
            CheckKeyField_ItemName()
            CheckSearchQuery()
            oEditText = MyForm.SBOForm.Items.Item(KeyField_ItemName).Specific
            oEditText.ClickPicker()
        End Sub
        ''' <summary>
        ''' The query is saved under the name "Search " &amp; FormType. It is rebuilt only when
        ''' pForceRebuild is set or no saved query in OUQR has that QName.
        ''' </summary>
        Public Sub CheckSearchQuery(Optional pForceRebuild As Boolean = False)
            Dim sFCQ As String = StrClean("Search " & FormType, False)

            If pForceRebuild OrElse SBOTools.GetSelect("SELECT 1 FROM OUQR WHERE QName='" & sFCQ & "'") <> "1" Then
                CheckhtChampsTable()

                Dim sQuery As String, sChamps As String
                Dim sPreQuery As String, sPostQuery As String
                Dim aliasVal As String = ""
                ' The key column comes first in the select list, so it is the value the formatted
                ' search returns.
                sPreQuery = "SELECT " & If(KeyField = "Code", KeyField, "[U_" & KeyField & "]")
                sPostQuery = " FROM [@" & UserTable & "] WHERE 1=1"

                Dim i As Integer
                Dim oItms As SAPbouiCOM.Items
                oItms = MyForm.SBOForm.Items
                ' Only edit and combo items are examined. An item whose DataBind cannot be read
                ' leaves aliasVal empty and is skipped.
                For i = 0 To oItms.Count - 1
                    Dim oItem As SAPbouiCOM.Item = oItms.Item(i)
                    Dim oType As SAPbouiCOM.BoFormItemTypes
                    oType = oItem.Type
                    aliasVal = ""
                    Try
                        Select Case oType
                            Case BoFormItemTypes.it_EDIT
                                aliasVal = CType(oItem.Specific, SAPbouiCOM.EditText).DataBind.Alias
                            Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                                aliasVal = CType(oItem.Specific, SAPbouiCOM.ComboBox).DataBind.Alias
                        End Select
                    Catch ex As Exception

                    End Try
                    If aliasVal <> "" Then
                        If aliasVal = "Code" OrElse aliasVal = "Name" Then
                            sChamps = aliasVal
                        Else
                            sChamps = "U_" & aliasVal
                        End If

                        If aliasVal <> "Code" AndAlso aliasVal <> "Name" Then
                            ' User-field aliases with no matching column in the table are left out
                            ' of the query.
                            If Not htChampsTable.ContainsKey(sChamps) Then Continue For
                        End If

                        ' The key column is already first in the list, so it is not added again.
                        If aliasVal <> KeyField Then
                            sPreQuery &= ", " & sChamps
                        End If

                        Dim oUserDataSource As SAPbouiCOM.UserDataSource
                        ' Each bound alias must also be the UID of one of the form's user data
                        ' sources, because its DataType decides how the filter is written.
                        oUserDataSource = MyForm.SBOForm.DataSources.UserDataSources.Item(aliasVal)

                        Dim sVal As String
                        Select Case oUserDataSource.DataType
                            Case SAPbouiCOM.BoDataType.dt_LONG_NUMBER, SAPbouiCOM.BoDataType.dt_QUANTITY, SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, SAPbouiCOM.BoDataType.dt_PRICE, SAPbouiCOM.BoDataType.dt_PERCENT, SAPbouiCOM.BoDataType.dt_MEASURE, SAPbouiCOM.BoDataType.dt_SUM, SAPbouiCOM.BoDataType.dt_RATE
                                ' $[$item.0.NUMBER] is formatted-search syntax for the item's
                                ' current value. A numeric item left at 0 adds no filter.
                                ' Otherwise the column must contain the value with '*' removed, so
                                ' 12 matches 112 and 120.
                                sVal = "$[$" & oItem.UniqueID & ".0.NUMBER]"
                                sPostQuery &= " AND ((" & sVal & "=0) OR ([" & sChamps & "] LIKE '%'+REPLACE(" & sVal & ", '*','')+'%'))"
                            Case Else
                                ' For a text item, an empty value adds no filter. Otherwise '*' is
                                ' stripped and the value is matched anywhere in the column, so
                                ' "ab*" becomes LIKE '%ab%'.
                                sVal = "$[$" & oItem.UniqueID & ".0.0]"
                                sPostQuery &= " AND ((ISNULL(" & sVal & ",'')='') OR ([" & sChamps & "] LIKE '%'+REPLACE(" & sVal & ", '*','')+'%'))"
                        End Select


                    End If
                Next
                oItms = Nothing

                sQuery = sPreQuery & sPostQuery
                SBOTools.AddLog(My.Application.Info.ProductName & " : (re)Build " & sFCQ & " = " & sQuery, 5)
                ' Passes the built query to SBOTools, which stores it under sFCQ for this form
                ' type and key item, passing pForceRebuild on.
                SBOTools.CheckFormatedSearch("IXVINOR_SBOTools", sFCQ, sQuery, FormType, KeyField_ItemName, "-1", Nothing, pForceRebuild)
            End If


        End Sub
        ''' <summary>
        ''' Does nothing once KeyField_ItemName is set. Otherwise it scans the items in order and
        ''' keeps the first edit or combo bound to KeyField, throwing when none is found. Errors
        ''' from reading DataBind are not caught here.
        ''' </summary>
        Public Sub CheckKeyField_ItemName()
            If KeyField_ItemName = "" Then
                Dim oItems As SAPbouiCOM.Items, i As Integer, bFound As Boolean
                Dim oItem As SAPbouiCOM.Item
                oItems = MyForm.SBOForm.Items
                i = 0 : bFound = False : oItem = Nothing
                Do While i <= oItems.Count - 1 AndAlso bFound = False
                    oItem = oItems.Item(i)
                    Select Case oItem.Type
                        Case SAPbouiCOM.BoFormItemTypes.it_EDIT
                            bFound = CType(oItem.Specific, SAPbouiCOM.EditText).DataBind.Alias = KeyField
                        Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                            bFound = CType(oItem.Specific, SAPbouiCOM.ComboBox).DataBind.Alias = KeyField
                    End Select
                    ' i is incremented even after a match, but oItem still holds the matched item,
                    ' so the loop exits with the right one.
                    i += 1
                Loop

                If bFound Then
                    KeyField_ItemName = oItem.UniqueID
                Else
                    Throw New Exception("Impossible de trouver un item associé à la datasource " & KeyField)
                End If

                oItems = Nothing
            End If

        End Sub

        ''' <summary>
        ''' Enables or disables four menu entries of this form together.
        ''' </summary>
        Public Sub EnableBrowseMenus(Optional ByVal pEnable As Boolean = True)
            MyForm.SBOForm.EnableMenu("1290", pEnable)
            MyForm.SBOForm.EnableMenu("1289", pEnable)
            MyForm.SBOForm.EnableMenu("1288", pEnable)
            MyForm.SBOForm.EnableMenu("1291", pEnable)
        End Sub
        ''' <summary>
        ''' Loads the smallest non-empty key. Keys are compared as SQL strings, which the 8-digit
        ''' zero padding keeps in numeric order, so "00000009" comes before "00000010".
        ''' </summary>
        Public Sub MoveFirst()
            Dim sCol As String = KeyField
            If KeyField <> "Code" And KeyField <> "Name" Then sCol = "U_" & KeyField
            Load(SBOTools.GetSelect("SELECT MIN([" & sCol & "]) FROM [@" & UserTable & "] WHERE ISNULL([" & sCol & "],'')<>''"))
        End Sub
        Public Sub MovePrevious()
            Dim sCol As String = KeyField
            If KeyField <> "Code" And KeyField <> "Name" Then sCol = "U_" & KeyField
            Dim sCode As String

            ' Finds the largest key below the one the form shows. When none exists, it wraps round
            ' to the last record.
            sCode = SBOTools.GetSelect("SELECT MAX([" & sCol & "]) FROM [@" & UserTable & "] WHERE [" & sCol & "]<'" & StrClean(MyForm.SBOForm.DataSources.UserDataSources.Item(KeyField).ValueEx, False) & "'")
            If sCode <> "" Then
                Load(sCode)
            Else
                MoveLast()
            End If
        End Sub
        Public Sub MoveNext()
            Dim sCol As String = KeyField
            If KeyField <> "Code" And KeyField <> "Name" Then sCol = "U_" & KeyField
            Dim sCode As String

            ' Finds the smallest key above the one the form shows. When none exists, it wraps
            ' round to the first record.
            sCode = SBOTools.GetSelect("SELECT MIN([" & sCol & "]) FROM [@" & UserTable & "] WHERE [" & sCol & "]>'" & StrClean(MyForm.SBOForm.DataSources.UserDataSources.Item(KeyField).ValueEx, False) & "'")

            If sCode <> "" Then
                Load(sCode)
            Else
                MoveFirst()
            End If
        End Sub
        Public Sub MoveLast()
            Dim sCol As String = KeyField
            If KeyField <> "Code" And KeyField <> "Name" Then sCol = "U_" & KeyField
            ' Loads the largest key. Unlike MoveFirst, this query does not exclude empty keys.
            Load(SBOTools.GetSelect("SELECT MAX([" & sCol & "]) FROM [@" & UserTable & "]"))
        End Sub


    End Class

    Public CFLAutoManaged As Boolean = False
    Public AutoManaged As Boolean = False
    Public PickerClicked As Boolean = False, PickerClicked_ItemUID As String = "", PickerClicked_ColUID As String = "", PickerClicked_Row As Integer = 0
    ''' <summary>
    ''' Stays Nothing until a subclass creates its helper.
    ''' </summary>
    Public AutoManage As clsAutoManage = Nothing


    Public MustOverride Sub ItemEvent(ByRef pEvent As Object, ByRef pBubbleEvent As Boolean)
    Public MustOverride Sub FormDataEvent(ByRef BusinessObjectInfo As Object, ByRef BubbleEvent As Boolean)
    Public Overridable Sub RightClickEvent(ByRef eventInfo As Object, ByRef BubbleEvent As Boolean)
    End Sub

    Public MustOverride Sub MenuEvent(ByRef pVal As Object, ByRef BubbleEvent As Boolean)
    Public MustOverride Sub PickerEvent(ByVal pItemUID As String, ByVal pColUID As String, pRowUID As String)
    Public MustOverride Function Load(Optional ByVal pFormUID As String = "") As String
    ''' <summary>
    ''' Drops this form's entry from the shared htForms table, using FormUID as the key.
    ''' </summary>
    Public Sub Remove()
        SBOTools.UI.Forms.htForms.Remove(FormUID)
    End Sub
    ''' <summary>
    ''' If SBOForm.Close throws, Remove is not reached, so the entry stays in htForms. The exception
    ''' is logged and not passed on.
    ''' </summary>
    Public Sub Close()
        Try
            SBOForm.Close()
            Remove()
        Catch ex As Exception
            SBOTools.AddLog(My.Application.Info.ProductName & " : Une exception non critique s'est produite lors du SBOForm.Close de la form " & FormUID & " : " & ex.Message & ex.StackTrace, 1)
        End Try

    End Sub
    ''' <summary>
    ''' clsAutoManage.Load calls this hook after filling the data sources and setting OK mode, while
    ''' the form is still frozen. pLoadOk is False when any field failed to convert.
    ''' </summary>
    Public Overridable Sub OnAutoManageLoad(ByVal pLoadOk As Boolean)
    End Sub
End Class
