' Creates SAP Business One user tables, user fields and user keys from definition rows held in the
' DataSet ds, then waits for the client to take the new structure into account. DoCheckInstall
' drives the sequence: it optionally reloads the definitions, calls DoWhatToDo only when
' SearchWhatToDo returns True and the user agrees, then optionally calls WaitForB1Notif.
' DoWhatToDo works through ColTablesToCreate, ColFieldsToCreate and ColIndexsToCreate, reporting
' progress to the B1 client and to optional WinForms controls. InsertManager queues rows for a
' user table and, on Flush, inserts them with consecutive Code values starting above the current
' maximum. UserFields.Remove deletes one user field found by table and alias.
Imports SAPbobsCOM
Imports ObsaTix.Objets
Imports System.Runtime.InteropServices

Partial Public Class SBOTools

#Region "DI"
    Partial Public Class DI

#Region "UserMetaDataDefinitionsManager"

#Region "DoWhatToDo"
        Partial Public Class UserMetaDataDefinitionsManager

            ''' <summary>
            ''' Creation runs in a fixed order: tables, then fields, then keys. Fields can then be
            ''' added to tables created in the same run, and keys can name those fields. The first
            ''' failure throws and stops the run. Anything already added stays in the database.
            ''' </summary>
            Public Sub DoWhatToDo(Optional ByVal pUseB1ProgressBar As Boolean = True, _
                                      Optional ByVal pUseB1StatusBar As Boolean = True, _
                                      Optional ByVal pWinFormProgressBar As System.Windows.Forms.ProgressBar = Nothing, _
                                      Optional ByVal pWinFormLabel As System.Windows.Forms.Label = Nothing)

                ' B1 feedback, meaning the progress bar, status bar text and the auto refresh
                ' toggle, is used only when SBOapp is set. The WinForms bar and label are updated
                ' whenever they are passed, so a run without the B1 client can still show
                ' progress.
                Dim AppliSBOExists As Boolean = (Not SBOapp Is Nothing)

                Dim vMsg As String
                Dim BCreateProgressBar As Boolean = pUseB1ProgressBar AndAlso AppliSBOExists
                Dim BCreateStatusBarMsg As Boolean = pUseB1StatusBar AndAlso AppliSBOExists

                Dim ProgressBari As SAPbouiCOM.ProgressBar = Nothing
                ' Each table, field and key counts as one step. For example, 2 tables, 5 fields
                ' and 1 key give a maximum of 8, and the bars reach it after the last key.
                Dim TotalActions As Integer = ColTablesToCreate.Count + ColFieldsToCreate.Count + ColIndexsToCreate.Count
                Dim DoneActions As Integer = 0

                Dim MetaDataAutoRefreshState As Boolean = False

                ' Auto refresh stays off while the structure is created. It is turned back on
                ' below only if it was on here. That step and stopping the progress bar also
                ' run when a creation fails.
                If AppliSBOExists Then
                    'On recupere l'option de mise à jour automatique de la metadata de B1 et on la met à OFF si necessaire
                    MetaDataAutoRefreshState = SBOapp.MetadataAutoRefresh
                    ' The value is switched off only if it was on, and the Finally block restores
                    ' it only in that case. A setting that was already off is never touched.
                    If MetaDataAutoRefreshState Then
                        SBOapp.MetadataAutoRefresh = False
                    End If
                End If

                'Creates the progress bar
                If BCreateProgressBar Then
                    ProgressBari = SBOapp.StatusBar.CreateProgressBar("Mise à jour de la structure de la base de données...", TotalActions, False)
                End If

                If Not pWinFormProgressBar Is Nothing Then
                    pWinFormProgressBar.Maximum = TotalActions
                End If

                Try
                    ' OUTB holds one definition row per user table. The row is found by TableName.
                    Dim t As DataTable = ds.Tables("OUTB")
                    For Each iTableName As String In ColTablesToCreate
                        vMsg = "Création de la table utilisateur " & iTableName
                        If BCreateStatusBarMsg Then SBOapp.StatusBar.SetText(vMsg, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        If Not pWinFormLabel Is Nothing Then
                            pWinFormLabel.Text = vMsg
                        End If

                        ' Only the first matching row is used. If no row matches, indexing (0)
                        ' throws, and the run stops with the Finally block still executed.
                        Dim dr As DataRow = t.Select("TableName='" & StrClean(iTableName, False) & "'")(0)
                        Dim oUserTablesMD As UserTablesMD
                        oUserTablesMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserTables)
                        oUserTablesMD.TableName = dr("TableName")
                        oUserTablesMD.TableDescription = dr("Descr")
                        oUserTablesMD.TableType = dr("ObjectType")
                        ' Only the exact value "Y" makes the table archivable; any other value
                        ' gives tNO.
                        oUserTablesMD.Archivable = IIf(dr("Archivable") = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)

                        ' Add returns 0 on success. On any other code the metadata object is
                        ' released before the exception is built from GetLastErrorDescription.
                        Dim errCode As Integer = oUserTablesMD.Add
                        If errCode <> 0 Then
                            ObsaTix.Objets.ReleaseComObject(oUserTablesMD)
                            Throw New Exception("Impossible de créer la table " & iTableName & " : " & SBOcomp.GetLastErrorDescription)
                        End If

                        ' Each metadata object is released as soon as its Add has run, before the
                        ' next one is requested. The DI API can refuse later metadata operations
                        ' while such objects are still alive.
                        ObsaTix.Objets.ReleaseComObject(oUserTablesMD)
                        DoneActions += 1
                        If BCreateProgressBar Then
                            ProgressBari.Value = DoneActions
                        End If
                        If Not pWinFormProgressBar Is Nothing Then
                            pWinFormProgressBar.Value = DoneActions
                        End If
                    Next

                    ' CUFD holds the field definitions and UFD1 holds their list of allowed
                    ' values.
                    t = ds.Tables("CUFD")
                    Dim t2 As DataTable = ds.Tables("UFD1")
                    t2.DefaultView.Sort = "TableID, FieldID, IndexID"

                    For Each iUFName As String In ColFieldsToCreate
                        vMsg = "Création du champ utilisateur " & iUFName
                        If BCreateStatusBarMsg Then StatusBarSetText(vMsg, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        If Not pWinFormLabel Is Nothing Then
                            pWinFormLabel.Text = vMsg
                        End If

                        Dim iTableID As String
                        Dim iAliasID As String
                        ' A field key has the form table.alias and is split at the first dot. For
                        ' example, "@ZART.COLOR" gives table "@ZART" and alias "COLOR". A key
                        ' without a dot makes IndexOf return -1, so Substring throws.
                        iTableID = iUFName.Substring(0, iUFName.IndexOf("."))
                        iAliasID = iUFName.Substring(iUFName.IndexOf(".") + 1)

                        Dim dr As DataRow = t.Select("TableID='" & iTableID & "' AND AliasID='" & iAliasID & "'")(0)
                        Dim oUserFieldsMD As UserFieldsMD
                        oUserFieldsMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
                        oUserFieldsMD.TableName = dr("TableID")
                        oUserFieldsMD.Name = dr("AliasID")
                        oUserFieldsMD.Description = dr("Descr")

                        ' A TypeID outside these five codes leaves Type at the value the new
                        ' object already has.
                        Select Case dr("TypeID")
                            Case "A"
                                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                            Case "D"
                                oUserFieldsMD.Type = BoFieldTypes.db_Date
                            Case "B"
                                oUserFieldsMD.Type = BoFieldTypes.db_Float
                            Case "M"
                                oUserFieldsMD.Type = BoFieldTypes.db_Memo
                            Case "N"
                                oUserFieldsMD.Type = BoFieldTypes.db_Numeric
                        End Select

                        ' An empty EditType maps to st_None. A code not listed leaves SubType
                        ' unchanged.
                        Dim SubTypeStr As String = GetStr(dr("EditType"), False)
                        Select Case SubTypeStr
                            Case "" : oUserFieldsMD.SubType = BoFldSubTypes.st_None
                            Case "?" : oUserFieldsMD.SubType = BoFldSubTypes.st_Address
                            Case "Q" : oUserFieldsMD.SubType = BoFldSubTypes.st_Quantity
                            Case "%" : oUserFieldsMD.SubType = BoFldSubTypes.st_Percentage
                            Case "I" : oUserFieldsMD.SubType = BoFldSubTypes.st_Image
                            Case "B" : oUserFieldsMD.SubType = BoFldSubTypes.st_Link
                            Case "M" : oUserFieldsMD.SubType = BoFldSubTypes.st_Measurement
                            Case "#" : oUserFieldsMD.SubType = BoFldSubTypes.st_Phone
                            Case "P" : oUserFieldsMD.SubType = BoFldSubTypes.st_Price
                            Case "T" : oUserFieldsMD.SubType = BoFldSubTypes.st_Time
                            Case "R" : oUserFieldsMD.SubType = BoFldSubTypes.st_Rate
                            Case "S" : oUserFieldsMD.SubType = BoFldSubTypes.st_Sum
                        End Select

                        oUserFieldsMD.Size = GetVal(dr("SizeID"), 0)
                        oUserFieldsMD.EditSize = GetVal(dr("EditSize"), 0)
                        ' DefaultValue is set only when Dflt is non-empty, so an empty default
                        ' never overrides the object's own.
                        If GetStr(dr("Dflt"), False) <> "" Then oUserFieldsMD.DefaultValue = GetStr(dr("Dflt"), False)
                        ' Any value other than "N" makes the field mandatory, including an empty
                        ' or missing NotNull. For example, "" gives tYES.
                        If GetStr(dr("NotNull"), False) <> "N" Then oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
                        ' LinkedTable is set only when RTable holds a table name.
                        If GetStr(dr("RTable"), False) <> "" Then oUserFieldsMD.LinkedTable = GetStr(dr("RTable"), False)

                        'Boucle sur les valeurs de la liste de choix éventuelle
                        Dim dr2s As DataRow()
                        ' Allowed values are matched on TableID and on the numeric FieldID of the
                        ' field row. They are not matched on the alias.
                        dr2s = t2.Select("TableID='" & dr("TableID") & "' AND FieldID=" & GetVal(dr("FieldID"), 0).ToString)
                        ' Each pass writes into the current ValidValues line. Add() appends a new
                        ' line only between entries, so no blank line is left at the end. For
                        ' example, 3 values call Add twice. With no rows the field gets no allowed
                        ' values.
                        For i As Integer = 0 To dr2s.Length - 1
                            oUserFieldsMD.ValidValues.Value = dr2s(i)("FldValue")
                            oUserFieldsMD.ValidValues.Description = dr2s(i)("Descr")

                            If i < dr2s.Length - 1 Then oUserFieldsMD.ValidValues.Add()
                        Next

                        Dim errCode As Integer = oUserFieldsMD.Add
                        If errCode <> 0 Then
                            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
                            Throw New Exception("Impossible de créer le champ " & iUFName & " : " & SBOcomp.GetLastErrorDescription)
                        End If

                        ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
                        DoneActions += 1
                        If BCreateProgressBar Then
                            ProgressBari.Value = DoneActions
                        End If
                        If Not pWinFormProgressBar Is Nothing Then
                            pWinFormProgressBar.Value = DoneActions
                        End If
                    Next

                    ' OUKD holds the key definitions and UKD1 holds the columns that make up each
                    ' key.
                    t = ds.Tables("OUKD")
                    t2 = ds.Tables("UKD1")
                    t2.DefaultView.Sort = "TableName, KeyID, SubKeyID"

                    For Each iIndexName As String In ColIndexsToCreate
                        vMsg = "Création de l'index utilisateur " & iIndexName
                        If BCreateStatusBarMsg Then StatusBarSetText(vMsg, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        If Not pWinFormLabel Is Nothing Then
                            pWinFormLabel.Text = vMsg
                        End If

                        Dim iTableName As String
                        Dim iKeyName As String
                        ' The key name splits at the first dot like a field name. For example,
                        ' "ZART.IDX1" gives table "ZART" and key "IDX1".
                        iTableName = iIndexName.Substring(0, iIndexName.IndexOf("."))
                        iKeyName = iIndexName.Substring(iIndexName.IndexOf(".") + 1)

                        Dim dr As DataRow = t.Select("TableName='" & iTableName & "' AND KeyName='" & iKeyName & "'")(0)
                        Dim oUserKeysMD As UserKeysMD
                        oUserKeysMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserKeys)
                        ' The definition row is looked up with the table name as written. The key
                        ' object receives it upper-cased.
                        oUserKeysMD.TableName = iTableName.ToUpper
                        oUserKeysMD.KeyName = iKeyName
                        oUserKeysMD.Unique = IIf(dr("UniqueKey") = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)

                        'Boucle sur les champs qui composent cet index
                        Dim dr2s As DataRow()
                        ' The key columns are matched by TableName and the numeric KeyID of the
                        ' key row. Elements uses the same fill-then-Add pattern as the allowed
                        ' values, so there is no trailing empty element.
                        dr2s = t2.Select("TableName='" & dr("TableName") & "' AND KeyID=" & GetVal(dr("KeyID"), 0).ToString)
                        For i As Integer = 0 To dr2s.Length - 1
                            oUserKeysMD.Elements.ColumnAlias = dr2s(i)("ColAlias")
                            If i < dr2s.Length - 1 Then oUserKeysMD.Elements.Add()
                        Next

                        Dim errCode As Integer = oUserKeysMD.Add
                        If errCode <> 0 Then
                            ObsaTix.Objets.ReleaseComObject(oUserKeysMD)
                            Throw New Exception("Impossible de créer l'index " & iIndexName & " : " & SBOcomp.GetLastErrorDescription)
                        End If

                        ObsaTix.Objets.ReleaseComObject(oUserKeysMD)
                        DoneActions += 1
                        If BCreateProgressBar Then
                            ProgressBari.Value = DoneActions
                        End If
                        If Not pWinFormProgressBar Is Nothing Then
                            pWinFormProgressBar.Value = DoneActions
                        End If
                    Next
                Finally
                    ' This block runs both after success and after any exception thrown above. The
                    ' B1 progress bar is always stopped and released, so it does not stay on
                    ' screen after a failure.
                    If BCreateProgressBar Then
                        ProgressBari.Stop()
                        ObsaTix.Objets.ReleaseComObject(ProgressBari)
                    End If

                    If AppliSBOExists Then
                        'On remet l'options d'auto refresh dans son etat initial si necessaire
                        If MetaDataAutoRefreshState Then
                            SBOapp.MetadataAutoRefresh = MetaDataAutoRefreshState
                        End If
                    End If
                End Try
            End Sub
        End Class
#End Region

#Region "WaitForB1Notif"
        Partial Public Class UserMetaDataDefinitionsManager

            ''' <summary>
            ''' Opens a marker form, then turns metadata auto refresh on. It then loops until that
            ''' form no longer exists. The status text ties this to the user accepting B1's request
            ''' to close all windows. The loop has no time limit, so it returns only once the form
            ''' is gone.
            ''' </summary>
            Public Sub WaitForB1Notif()
                Dim Spinner As String() = {"[|  ]", "[/  ]", "[-  ]", "[\  ]", "[ | ]", "[ / ]", "[ - ]", "[ \ ]", "[  |]", "[  /]", "[  -]", "[  \]"}
                Dim SpinnerIndex As Integer = 0
                AddLog("Attente de la notification par SAP de la prise en compte de ces modifications.", 4)

                Dim iForm As SAPbouiCOM.Form = SBOforms.Add("frmTemoin", SAPbouiCOM.BoFormTypes.ft_Fixed)
                iForm.Top = 8000
                iForm.Left = 8000

                ' Auto refresh is turned on here whatever its state was before DoWhatToDo ran.
                SBOapp.MetadataAutoRefresh = True

                While FormExists("frmTemoin")
                    SpinnerIndex += 1
                    ' The index wraps after the last of the 12 frames: it runs 1 to 11, then goes
                    ' back to 0. The first frame shown is therefore index 1.
                    If SpinnerIndex > Spinner.Length - 1 Then SpinnerIndex = 0
                    StatusBarSetText(My.Application.Info.ProductName & " : Initialisation de la base... cliquez sur 'Oui' quand SAP vous demandera la fermeture de toutes les fenêtres... " & Spinner(SpinnerIndex), SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
                    ' 1000 \ 3 is integer division, so each cycle sleeps 333 ms, about three
                    ' spinner frames a second.
                    System.Threading.Thread.Sleep(1000 \ 3)
                End While

                StatusBarSetText(My.Application.Info.ProductName & " : Initialisation de la base terminée.", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)

            End Sub

        End Class

#End Region

#Region "DoCheckInstall"
        Partial Public Class UserMetaDataDefinitionsManager
            'Function a appeller d'urgence pr verifier/corriger l'installation de la structure B1. Le revoyeur d'erreur idéal
            Public Function DoCheckInstall(Optional ByVal pFileName As String = "", Optional ByVal pAskUserConfirmation As Boolean = True, Optional ByVal pWaitForB1Notif As Boolean = True, Optional ByVal pUseB1ProgressBar As Boolean = True, Optional ByVal pUseB1StatusBar As Boolean = True, Optional ByVal pWinFormProgressBar As System.Windows.Forms.ProgressBar = Nothing, Optional ByVal pWinFormLabel As System.Windows.Forms.Label = Nothing) As Boolean

                ' An empty file name keeps the definitions already in ds. A name resets ds through
                ' Init_ds before LoadDefs reads the file.
                If pFileName <> "" Then
                    Me.Init_ds()
                    Me.LoadDefs(pFileName)
                End If

                ' The result is False when there is nothing to create or the user declines, and
                ' nothing is changed in either case. It is True after creation. Exceptions from
                ' DoWhatToDo reach the caller, and then no wait takes place.
                If Me.SearchWhatToDo Then
                    If pAskUserConfirmation Then
                        If Not Me.GetUserConfirmation(True) Then Return False
                    End If

                    Me.DoWhatToDo(pUseB1ProgressBar, pUseB1StatusBar, pWinFormProgressBar, pWinFormLabel)
                Else
                    Return False
                End If

                ' Only the creation path reaches this point, because every other path has already
                ' returned.
                If pWaitForB1Notif Then Me.WaitForB1Notif()

                Return True

            End Function

        End Class
#End Region

#End Region

#Region "UserTables"
        Public Class UserTables
            ''' <summary>
            ''' Rows are queued with Push as a column list plus a matching value list. Flush writes
            ''' them all into the user table, gives each row consecutive Code and Name values, and
            ''' empties the queue. Queries go through either a DI recordset or an ADO connection,
            ''' chosen by the Flush overload.
            ''' </summary>
            Public Class InsertManager

                ''' <summary>
                ''' Both dictionaries use the same keys 0 to n-1. The column list and the value list
                ''' with the same key form one INSERT.
                ''' </summary>
                Private InsertListColPart As New Dictionary(Of Integer, String)
                Private InsertValuesPart As New Dictionary(Of Integer, String)

                Private TableName As String
                Private CodeFixedSize As Integer = 0

                'Utilisés par RunQuery
                Private RunQuery_Tb As SAPbobsCOM.Recordset = Nothing
                Private RunQuery_ADOcnSBO As ADODB.Connection = Nothing
                Private RunQuery_ADOTb As New ADODB.Recordset

                Public Sub New(ByVal pTableName As String, Optional ByVal CodeSizeFixed As Integer = 0)
                    ' Quotes, the @ prefix and brackets are stripped, so "@ZART", "[@ZART]" and
                    ' "ZART" all become "ZART". Every query adds the @ and the double quotes back.
                    TableName = pTableName.Replace("""", "").Replace("@", "").Replace("[", "").Replace("]", "")
                End Sub

                Public Sub Push(ByVal pListColPart As String, ByVal pValuePart As String)
                    ' The key is the current count, so keys stay consecutive from 0 because rows
                    ' are only added, and both dictionaries are always cleared together.
                    Dim i As Integer = InsertListColPart.Count
                    InsertListColPart.Add(i, pListColPart)
                    InsertValuesPart.Add(i, pValuePart)
                End Sub

                Public Sub ReplaceInValues(ByVal pSearch As String, ByVal pReplace As String)
                    ' The replacement applies to every queued value part. Column lists are not
                    ' changed.
                    For i As Integer = 0 To InsertValuesPart.Count - 1
                        InsertValuesPart(i) = InsertValuesPart(i).Replace(pSearch, pReplace)
                    Next
                End Sub

                ''' <summary>
                ''' The ADO connection is used when Flush has set one. Otherwise the DI recordset
                ''' runs the query and is created on first use.
                ''' </summary>
                Private Sub RunQuery(ByVal pReqSql As String)
                    If RunQuery_ADOcnSBO Is Nothing Then
                        If RunQuery_Tb Is Nothing Then RunQuery_Tb = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        RunQuery_Tb.DoQuery(pReqSql)
                    Else
                        RunQuery_ADOcnSBO.Execute(pReqSql)
                    End If
                End Sub

                Private Function GetSelect(ByVal pReqSql As String) As String
                    If RunQuery_ADOcnSBO Is Nothing Then
                        If RunQuery_Tb Is Nothing Then RunQuery_Tb = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        RunQuery_Tb.DoQuery(pReqSql)
                        ' The result is the first column of the first row, or "" when the query
                        ' returns no rows.
                        If RunQuery_Tb.EoF Then Return "" Else Return RunQuery_Tb.Fields.Item(0).Value
                    Else
                        ' The shared ADO recordset is closed after each read so the next one can
                        ' open it again; a null value (MAX on an empty table) reads as "".
                        RunQuery_ADOTb.Open(pReqSql, RunQuery_ADOcnSBO)
                        GetSelect = If(RunQuery_ADOTb.EOF, "", GetStr(RunQuery_ADOTb.Fields.Item(0).Value, False))
                        RunQuery_ADOTb.Close()
                    End If
                End Function

                ''' <summary>
                ''' When IsB1HVersion is True, rows are inserted one statement at a time, numbered
                ''' from the maximum Code read after locking the table. Otherwise, the whole queue
                ''' goes as the single batch built by FlushToReqSql.
                ''' </summary>
                Private Sub RunQueries()
                    If SBOTools.IsB1HVersion Then
                        Try

                            ' The exclusive lock stops other sessions from inserting between
                            ' reading the maximum Code and writing the new rows, so codes are not
                            ' taken twice.
                            RunQuery("LOCK TABLE ""@" & TableName & """ IN EXCLUSIVE MODE")
                            Dim LastCodeValue As String = GetSelect("SELECT MAX(cast(""Code"" as Integer)) FROM ""@" & TableName & """")
                            ' Row i gets Code and Name newCode + i. For example, a maximum Code of
                            ' 41 gives 42, 43 and so on for the queued rows.
                            Dim newCode As Integer = xVal(LastCodeValue) + 1
                            Dim ReqSqlStr As String
                            For i As Integer = 0 To InsertListColPart.Count - 1
                                ReqSqlStr = "INSERT INTO ""@" & TableName & """ (""Code"", ""Name"", " & InsertListColPart(i) & ")VALUES ('" & (newCode + i).ToString & "', '" & (newCode + i).ToString & "', " & InsertValuesPart(i) & ")"
                                RunQuery(ReqSqlStr)
                            Next
                        Catch ex As Exception
                            Throw
                        End Try
                    Else
                        RunQuery(FlushToReqSql)
                    End If
                End Sub

                Public Sub Flush(Optional ByVal pSboComp As SAPbobsCOM.Company = Nothing)
                    ' The given company is used when one is passed; otherwise, the shared SBOcomp
                    ' is used.
                    Dim iSBOcomp As SAPbobsCOM.Company = IIf(pSboComp Is Nothing, SBOcomp, pSboComp)
                    RunQuery_Tb = iSBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' Clearing the ADO connection makes RunQuery and GetSelect take the DI
                    ' recordset path for this flush.
                    RunQuery_ADOcnSBO = Nothing
                    RunQueries()
                    ' Clear runs only after RunQueries has returned. If a query throws, the queued
                    ' rows stay pending.
                    Clear()
                End Sub

                Public Sub Flush(ByVal pADOcnSBO As ADODB.Connection)
                    RunQuery_Tb = Nothing
                    ' With the connection set, every query of this flush goes through ADO.
                    RunQuery_ADOcnSBO = pADOcnSBO
                    RunQueries()
                    Clear()
                End Sub

                Public Sub Flush(ByVal pUseADOcnSBO As Boolean)
                    If pUseADOcnSBO Then
                        ' VerifCnx is called before the shared ADOcnSBO is handed to the ADO
                        ' overload.
                        SBOTools.ADO.VerifCnx()
                        Me.Flush(SBOTools.ADO.ADOcnSBO)
                    Else
                        Me.Flush(SBOTools.SBOcomp)
                    End If
                End Sub

                Private Function FlushToReqSql() As String
                    Dim ReqSql As New System.Text.StringBuilder

                    If SBOTools.IsB1HVersion Then
                        ' RunQueries calls this method only when IsB1HVersion is False, so this
                        ' exception does not occur on that path.
                        Throw New Exception("B1H not supported by SBOTools.DI.UserTables.InsertManager.FlushToReqSql")
                    Else
                        ReqSql.Append("Declare @NextCode as integer " & vbCrLf)
                        ReqSql.Append("SELECT @NextCode = coalesce(max(cast(""Code"" as integer)+1),0) from ""@" & TableName & """ " & vbCrLf)
                    End If

                    For i As Integer = 0 To InsertListColPart.Count - 1
                        ReqSql.Append("Insert into ""@" & TableName & """ (""Code"", ""Name"", " & InsertListColPart(i) & ")")
                        ReqSql.Append("Values (@NextCode, @NextCode, " & InsertValuesPart(i) & ")" & vbCrLf)
                        ReqSql.Append("SELECT @NextCode = @NextCode + 1" & vbCrLf)
                    Next

                    ' The queue is emptied as soon as the text is built, before the batch has run.
                    Clear()
                    Return ReqSql.ToString
                End Function

                Public Sub Clear()
                    InsertListColPart.Clear()
                    InsertValuesPart.Clear()
                End Sub
            End Class
        End Class
#End Region

#Region "UserFields"
        Partial Public Class UserFields

            'CODE SUR LA ZU APPARTENANT A LA TABLE UDT AJOUTE DEPUIS LE 02/05/2013

            Public Shared Sub Remove(ByVal pTableID As String, ByVal pZUName As String) 'For exemple : ("@ZARTICLE", "LINKED")
                ' The field is found by the FieldID that CUFD stores for the table and alias.
                ' Single quotes in both names are doubled so they stay inside the SQL literals.
                Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

                ' GetByKey must load the field before Remove can act on it. If it cannot, an
                ' exception is thrown and nothing is removed.
                If Not oUserFieldsMD.GetByKey(pTableID, SBOTools.GetSelect("SELECT ""FieldID"" FROM ""CUFD"" WHERE ""TableID"" = '" & Replace(pTableID, "'", "''") & "' AND ""AliasID"" = '" & Replace(pZUName, "'", "''") & "'")) Then
                    Throw New Exception("La ZU " & pTableID & ".U_" & pZUName & " n'est pas accessible pour sa suppression")
                End If

                ' Remove returns 0 on success. Any other code is reported with
                ' GetLastErrorDescription after the object is released.
                Dim RetCode As Integer = oUserFieldsMD.Remove
                If RetCode <> 0 Then
                    ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
                    Throw New Exception("Erreur lors de la suppression de la ZU " & pTableID & ".U_" & pZUName & " avec le message suivant : " & SBOTools.SBOcomp.GetLastErrorDescription)
                End If
                ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            End Sub
        End Class
#End Region

    End Class
#End Region

End Class
