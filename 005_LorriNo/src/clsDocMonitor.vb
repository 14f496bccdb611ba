' Keeps one row per open document of form type "149" in the user table IXVINOR_DocOuverts,
' recording series, number, application, workstation, process, Windows and SAP logins, and
' first/last-seen timestamps, so that other sessions can detect a document already in use. Init
' must run first: it binds the UI application and DI company, optionally routes every query
' through a supplied ADO connection, creates the table when logged in as manager, sets the two
' open-actions and the refresh timer, and purges rows of dead local processes. After that, the
' form-data handler checks GetOpenState when a document loads, then warns or blocks, and writes a
' row with WriteOpen. The close/unload and menu handlers remove that row with WriteClose. The
' timer calls AutoActu to rewrite this process's rows so their LastSeen stays inside
' GetOpenState's freshness window, and the query and event routines exit at once while Enabled is
' False.
Imports ObsaTix

Public Class clsDocMonitor

  ''' <summary>
  ''' Drives the load check in SBOapp_FormDataEvent: Ignore skips the check, Informe only shows the
  ''' message box, and Bloque shows it and also disables item "1" of the form.
  ''' </summary>
  Public Enum en_TypeAction
    Ignore = 0
    Informe = 1
    Bloque = 2
  End Enum

#Region "Déclaration des variables"

  ''' <summary>
  ''' Declared WithEvents so Timer_Tick attaches as soon as SetTimerAutoActu assigns a timer; being
  ''' a Windows Forms timer, its ticks run on the UI thread.
  ''' </summary>
  Public Shared WithEvents TimerAutoActu As System.Windows.Forms.Timer = Nothing

  ''' <summary>
  ''' WithEvents lets the three Handles clauses below (form data, item and menu events) attach
  ''' whenever Init assigns this field, and detach if it is reassigned.
  ''' </summary>
  Public Shared WithEvents SBOapp As SAPbouiCOM.Application
  Public Shared SBOcomp As SAPbobsCOM.Company = Nothing
  ''' <summary>
  ''' When True, every query in this class goes through ADOcnx instead of a DI Recordset; Init turns
  ''' it on only when it is given a connection.
  ''' </summary>
  Public Shared UseADOcnx As Boolean = False
  Public Shared ADOcnx As ADODB.Connection

  ''' <summary>
  ''' Only prefixes status-bar messages; it is unrelated to the pAppName values (such as "SAP")
  ''' stored in U_AppName.
  ''' </summary>
  Public Shared AppName As String = System.Windows.Forms.Application.ProductName

#End Region

#Region "Déclaration des propriétés"

  ''' <summary>
  ''' Both actions start as Ignore here, but Init's defaults put the "other application" action at
  ''' Bloque.
  ''' </summary>
  Private Shared _ActionOuvertureSAP_DevisDejaOuvertDansSAP As en_TypeAction = en_TypeAction.Ignore
  Private Shared _ActionOuvertureSAP_DevisDejaOuvertDansAutre As en_TypeAction = en_TypeAction.Ignore
  ''' <summary>
  ''' Untyped, so it is Object-valued. Each set recomputes _Enabled as "either action is not
  ''' Ignore", which overrides any earlier value set through Enabled; with both at Ignore,
  ''' monitoring switches off.
  ''' </summary>
  Shared Property ActionOuvertureSAP_DevisDejaOuvertDansSAP
    Get
      Return _ActionOuvertureSAP_DevisDejaOuvertDansSAP
    End Get
    Set(ByVal value)
      _ActionOuvertureSAP_DevisDejaOuvertDansSAP = value
      _Enabled = (_ActionOuvertureSAP_DevisDejaOuvertDansSAP <> en_TypeAction.Ignore OrElse _ActionOuvertureSAP_DevisDejaOuvertDansAutre <> en_TypeAction.Ignore)
    End Set
  End Property

  ''' <summary>
  ''' Same recomputation as the property above, so whichever action was set last decides Enabled
  ''' together with the other one's current value.
  ''' </summary>
  Shared Property ActionOuvertureSAP_DevisDejaOuvertDansAutre
    Get
      Return _ActionOuvertureSAP_DevisDejaOuvertDansAutre
    End Get
    Set(ByVal value)
      _ActionOuvertureSAP_DevisDejaOuvertDansAutre = value
      _Enabled = (_ActionOuvertureSAP_DevisDejaOuvertDansAutre <> en_TypeAction.Ignore OrElse _ActionOuvertureSAP_DevisDejaOuvertDansSAP <> en_TypeAction.Ignore)
    End Set
  End Property

#End Region

#Region "Déclarations des fonctions"

  ''' <summary>
  ''' Starts True and is written by Enabled and by both action setters, whichever ran last winning;
  ''' nearly every routine below checks it first.
  ''' </summary>
  Private Shared _Enabled As Boolean = True
  ''' <summary>
  ''' Creates the table, its nine user fields and the DocNum index, each only if missing, so it can
  ''' be rerun. It returns True when at least one table or field was created and False when
  ''' everything already existed. The first failing Add throws, leaving earlier creations in place,
  ''' whereas a failed index only produces a warning.
  ''' </summary>
  Public Shared Function CheckInstall() As Boolean
    Dim ReturnValue As Boolean

    ReturnValue = False

    'Contrôle de la présence de la SBOcomp
    If SBOcomp Is Nothing Then
      ' Falls back to the shared SBOTools company when Init has not supplied one.
      SBOcomp = SBOTools.SBOcomp
    End If

    'Ajout des tables et champs
    Dim lErr As Long
    'Table IXVINOR_DocOuverts
    If Not SBOTools.UDTExists("IXVINOR_DocOuverts") Then
      Dim oTable As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
      oTable.TableName = "IXVINOR_DocOuverts"
      oTable.TableDescription = "Documents ouverts"
      ' A no-object table has only Code and Name as built-in columns, which WriteOpen fills with
      ' its zero-padded counter.
      oTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
      lErr = oTable.Add
      If lErr <> 0& Then Throw New Exception("Impossible de créer la table IXVINOR_DocOuverts : " & SBOcomp.GetLastErrorDescription)
      ' Each metadata object is released right after Add, before the next one is requested from
      ' the company.
      ObsaTix.Objets.ReleaseComObject(oTable)
      ReturnValue = True
    End If

    'Champ AppName
    If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "AppName") Then
      Dim oUField As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
      oUField.TableName = "IXVINOR_DocOuverts"
      oUField.Name = "AppName"
      oUField.Description = "Application"
      oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
      oUField.EditSize = 250
      lErr = oUField.Add
      If lErr <> 0& Then Throw New Exception("Impossible de créer le champ 'AppName' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
      ObsaTix.Objets.ReleaseComObject(oUField)
      ReturnValue = True
    End If

    'Champ HostName
    If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "HostName") Then
      Dim oUField As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
      oUField.TableName = "IXVINOR_DocOuverts"
      oUField.Name = "HostName"
      oUField.Description = "Poste"
      oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
      oUField.EditSize = 250
      lErr = oUField.Add
      If lErr <> 0& Then Throw New Exception("Impossible de créer le champ 'HostName' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
      ObsaTix.Objets.ReleaseComObject(oUField)
      ReturnValue = True
    End If

    'Champ ProcessID
    If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "ProcessID") Then
      Dim oUField As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
      oUField.TableName = "IXVINOR_DocOuverts"
      oUField.Name = "ProcessID"
      oUField.Description = "ProcessID"
      ' The process ID is stored as text, so later queries compare it with a quoted decimal string
      ' and ClearInexistantProcess converts it back to a number.
      oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
      oUField.EditSize = 250
      lErr = oUField.Add
      If lErr <> 0& Then Throw New Exception("Impossible de créer le champ 'ProcessID' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
      ObsaTix.Objets.ReleaseComObject(oUField)
      ReturnValue = True
    End If

    'Champ LoginWIN
    If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "LoginWin") Then
      Dim oUField As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
      oUField.TableName = "IXVINOR_DocOuverts"
      oUField.Name = "LoginWin"
      oUField.Description = "Login Windows"
      oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
      oUField.EditSize = 250
      lErr = oUField.Add
      If lErr <> 0& Then Throw New Exception("Impossible de créer le champ 'LoginWin' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
      ObsaTix.Objets.ReleaseComObject(oUField)
      ReturnValue = True
    End If

    'Champ LoginSBO
    If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "LoginSBO") Then
      Dim oUField As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
      oUField.TableName = "IXVINOR_DocOuverts"
      oUField.Name = "LoginSBO"
      oUField.Description = "Login SAP"
      oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
      oUField.EditSize = 250
      lErr = oUField.Add
      If lErr <> 0& Then Throw New Exception("Impossible de créer le champ 'LoginSBO' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
      ObsaTix.Objets.ReleaseComObject(oUField)
      ReturnValue = True
    End If

    'Champ Series
    If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "Series") Then
      Dim oUField As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
      oUField.TableName = "IXVINOR_DocOuverts"
      oUField.Name = "Series"
      oUField.Description = "Souche"
      oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
      oUField.Size = 250
      lErr = oUField.Add
      If lErr <> 0& Then Throw New Exception("Impossible de créer le champ 'Series' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
      ObsaTix.Objets.ReleaseComObject(oUField)
      ReturnValue = True
    End If

    'Champ DocNum
    If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "DocNum") Then
      Dim oUField As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
      oUField.TableName = "IXVINOR_DocOuverts"
      oUField.Name = "DocNum"
      oUField.Description = "Numero"
      oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
      oUField.Size = 250
      lErr = oUField.Add
      If lErr <> 0& Then Throw New Exception("Impossible de créer le champ 'DocNum' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
      ObsaTix.Objets.ReleaseComObject(oUField)
      ReturnValue = True
    End If

    'Champ FirstSeen
    If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "FirstSeen") Then
      Dim oUField As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
      oUField.TableName = "IXVINOR_DocOuverts"
      oUField.Name = "FirstSeen"
      oUField.Description = "FirstSeen"
      ' The timestamps are stored as "yyyy-MM-dd HH:mm:ss" text, and ClearOlderThan and
      ' GetOpenState hand that text to DATEDIFF.
      oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
      oUField.Size = 250
      lErr = oUField.Add
      If lErr <> 0& Then Throw New Exception("Impossible de créer le champ 'FirstSeen' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
      ObsaTix.Objets.ReleaseComObject(oUField)
      ReturnValue = True
    End If

    'Champ LastSeen
    If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "LastSeen") Then
      Dim oUField As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
      oUField.TableName = "IXVINOR_DocOuverts"
      oUField.Name = "LastSeen"
      oUField.Description = "LastSeen"
      oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
      oUField.Size = 250
      lErr = oUField.Add
      If lErr <> 0& Then Throw New Exception("Impossible de créer le champ 'LastSeen' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
      ObsaTix.Objets.ReleaseComObject(oUField)
      ReturnValue = True
    End If

    ' The index covers U_DocNum, which the lookups in WriteUpdate, WriteClose and GetOpenState all
    ' filter on; without it those queries still run, only slower, hence the warning instead of an
    ' exception.
    If Not SBOTools.IndexExists("IXVINOR_DocOuverts", "ixDocNum") Then
      lErr = SBOTools.CreateIndex("IXVINOR_DocOuverts", "ixDocNum", "DocNum", False)
      If lErr <> 0 Then
        SBOTools.SetStatusBarMessage(AppName & " : Création de l'index @IXVINOR_DocOuverts.ixDocNum impossible. Performances réduites. " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Long, True)
      End If
    End If

    Return ReturnValue
  End Function

  Shared Property Enabled As Boolean
    Get
      Return _Enabled
    End Get
    Set(ByVal value As Boolean)
      _Enabled = value
    End Set
  End Property

  ''' <summary>
  ''' Inserts one row for the document as opened by this process on this workstation, with FirstSeen
  ''' and LastSeen both set to now. Nothing checks for an existing row, so two calls for the same
  ''' document give two rows; AutoActu avoids this by deleting its rows before rewriting them.
  ''' </summary>
  Public Shared Sub WriteOpen(pAppName As String, pSeries As Long, pDocNum As Long)

    If Not Enabled Then Exit Sub

    ' The batch below relies on T-SQL (transaction, @ variables, bracketed names, locking hints),
    ' so HANA installations only get a log entry.
    If SBOTools.IsB1HVersion Then
      SBOTools.AddLog("B1H not supported by clsDocMonitor.WriteOpen", 1)
      Exit Sub
    End If

    ' UPDLOCK with HOLDLOCK keeps the range locked until commit, so two sessions cannot compute
    ' the same next Code. Example: the highest Code is "00000041", the cast gives 41 + 1 = 42, and
    ' STUFF replaces the last two of the eight zeros (start 9 - 2 = 7) to give "00000042". On an
    ' empty table, coalesce makes it "00000001".
    Dim execQuery As String = "begin tran" & vbNewLine _
                            & "declare @NextCode as varchar(8) ;" & vbNewLine _
                            & "select @NextCode=cast(coalesce(Max(cast(Code as int)),0)+1 as varchar(8)) FROM [@IXVINOR_DocOuverts] WITH (UPDLOCK, HOLDLOCK) ; " & vbNewLine _
                            & "select @NextCode=stuff('00000000',9-len(@NextCode),len(@NextCode),@NextCode) ; " & vbNewLine _
                            & "insert into [@IXVINOR_DocOuverts] (Code,Name, U_AppName, U_HostName,U_ProcessID, U_LoginWin, U_LoginSBO, U_Series, U_DocNum, U_FirstSeen, U_LastSeen) VALUES (@NextCode, @NextCode, '" & Objets.StrClean(pAppName, False) & "', '" & Objets.StrClean(System.Environment.MachineName, False) & "', '" & System.Diagnostics.Process.GetCurrentProcess().Id.ToString & "', '" & Objets.StrClean(System.Environment.UserName, False) & "', '" & Objets.StrClean(SBOcomp.UserName, False) & "', '" & pSeries.ToString & "', '" & pDocNum.ToString & "', '" & Objets.StrClean(Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), False) & "', '" & Objets.StrClean(Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), False) & "' ) ;" & vbNewLine _
                            & "commit"

    If UseADOcnx Then
      ADOcnx.Execute(execQuery)
    Else
      ' The DI Recordset is released right after its single query; the same pattern repeats in
      ' every writer below.
      Dim oRecTmp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
      oRecTmp.DoQuery(execQuery)
      ObsaTix.Objets.ReleaseComObject(oRecTmp)
    End If
  End Sub

  ''' <summary>
  ''' Only refreshes U_LastSeen, for every row with this document number whatever its workstation or
  ''' process. An empty pAppName drops the application filter and any negative pSeries drops the
  ''' series filter; for example, ("", -1, 125) touches every row of number 125.
  ''' </summary>
  Public Shared Sub WriteUpdate(pAppName As String, pSeries As Long, pDocNum As Long)

    If Not Enabled Then Exit Sub

    Dim execQuery As String = "UPDATE """ & "@IXVINOR_DOCOUVERTS" & """ SET ""U_LastSeen""='" & Objets.StrClean(Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), False) & "' WHERE ""U_DocNum""='" & pDocNum.ToString & "'"
    If pAppName <> "" Then
      execQuery &= " AND ""U_AppName""='" & Objets.StrClean(pAppName, False) & "'"
    End If
    If pSeries >= 0 Then
      execQuery &= " AND ""U_Series""='" & pSeries.ToString & "'"
    End If

    If UseADOcnx Then
      ADOcnx.Execute(execQuery)
    Else
      Dim oRecTmp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
      oRecTmp.DoQuery(execQuery)
      ObsaTix.Objets.ReleaseComObject(oRecTmp)
    End If

  End Sub

  ''' <summary>
  ''' Called with "SAP" by all three event handlers. An empty pAppName removes the rows of any
  ''' application that match the number, series, workstation and process.
  ''' </summary>
  Public Shared Sub WriteClose(pSeries As Long, pDocNum As Long, Optional pAppName As String = "")

    If Not Enabled Then Exit Sub

    ' Deletes the matching rows that this process wrote on this workstation, so another user
    ' holding the same document keeps his row. Only -1 drops the series filter here, unlike the
    ' negative test in WriteUpdate.
    Dim execQuery As String = "DELETE FROM """ & "@IXVINOR_DOCOUVERTS" & """ WHERE ""U_DocNum""='" & pDocNum.ToString & "' AND ""U_HostName""='" & Objets.StrClean(System.Environment.MachineName, False) & "' AND ""U_ProcessID""='" & System.Diagnostics.Process.GetCurrentProcess().Id.ToString & "'"
    If pSeries <> -1 Then
      execQuery &= " AND ""U_Series""='" & pSeries.ToString & "'"
    End If
    If pAppName <> "" Then
      execQuery &= " AND ""U_AppName""='" & Objets.StrClean(pAppName, False) & "'"
    End If

    If UseADOcnx Then
      ADOcnx.Execute(execQuery)
    Else
      Dim oRecTmp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
      oRecTmp.DoQuery(execQuery)
      ObsaTix.Objets.ReleaseComObject(oRecTmp)
    End If

  End Sub

  ''' <summary>
  ''' Removes every row written by process pID on this workstation, or only that process's rows for
  ''' one application when pOnlyAppName is given.
  ''' </summary>
  Public Shared Sub ClearForProcess(pID As Long, Optional pOnlyAppName As String = "")

    If Not Enabled Then Exit Sub

    ' Matches the process ID on this workstation only, since other workstations reuse the same IDs.
    Dim execQuery As String = "DELETE FROM """ & "@IXVINOR_DOCOUVERTS" & """ WHERE ""U_ProcessID""='" & pID.ToString & "' AND ""U_HostName""='" & Objets.StrClean(System.Environment.MachineName, False) & "'"
    If pOnlyAppName <> "" Then
      execQuery &= " AND ""U_AppName""='" & Objets.StrClean(pOnlyAppName, False) & "'"
    End If

    If UseADOcnx Then
      ADOcnx.Execute(execQuery)
    Else
      Dim oRecTmp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
      oRecTmp.DoQuery(execQuery)
      ObsaTix.Objets.ReleaseComObject(oRecTmp)
    End If
  End Sub

  ''' <summary>
  ''' AutoActu calls this with "SAP" so it can rewrite its rows for that application without
  ''' touching other applications running in the same process.
  ''' </summary>
  Public Shared Sub ClearForMyProcess(Optional pOnlyAppName As String = "")

    If Not Enabled Then Exit Sub

    ClearForProcess(System.Diagnostics.Process.GetCurrentProcess().Id, pOnlyAppName)
  End Sub

  ''' <summary>
  ''' Lists the process IDs of rows left on this workstation by the current Windows user and deletes
  ''' the rows of each ID that no longer runs here. An ID now held by any running process, even an
  ''' unrelated one, counts as alive. A repeated ID simply triggers a second delete that matches
  ''' nothing.
  ''' </summary>
  Public Shared Sub ClearInexistantProcess()

    If Not Enabled Then Exit Sub

    Dim execQuery = "SELECT ""U_ProcessID"" FROM """ & "@IXVINOR_DOCOUVERTS" & """ WHERE ""U_HostName""='" & Objets.StrClean(System.Environment.MachineName, False) & "' AND ""U_LoginWin""='" & Objets.StrClean(System.Environment.UserName, False) & "'"

    If UseADOcnx Then
      Dim oRecTmpADO As New ADODB.Recordset
      oRecTmpADO.Open(execQuery, ADOcnx)
      While Not oRecTmpADO.EOF
        ' U_ProcessID is text, converted to Long implicitly here; a non-numeric value would throw
        ' out of the loop.
        Dim lID As Long = oRecTmpADO.Fields(0).Value

        Dim oProc As System.Diagnostics.Process = Nothing
        Try
          ' GetProcessById throws when no process has that ID; the Catch leaves oProc as Nothing,
          ' which the test below treats as a dead process.
          oProc = System.Diagnostics.Process.GetProcessById(lID)
        Catch ex As Exception
          'Rien à faire
        End Try
        ' HasExited covers a process object that was obtained but whose process has ended.
        If oProc Is Nothing OrElse oProc.HasExited Then
          ClearForProcess(lID, "")
        End If

        oRecTmpADO.MoveNext()
      End While
    Else
      Dim oRecTmp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
      oRecTmp.DoQuery(execQuery)
      While Not oRecTmp.EoF
        Dim lID As Long = oRecTmp.Fields.Item(0).Value

        Dim oProc As System.Diagnostics.Process = Nothing
        Try
          oProc = System.Diagnostics.Process.GetProcessById(lID)
        Catch ex As Exception
          'Rien à faire
        End Try
        If oProc Is Nothing OrElse oProc.HasExited Then
          ClearForProcess(lID, "")
        End If

        oRecTmp.MoveNext()
      End While
      ObsaTix.Objets.ReleaseComObject(oRecTmp)
    End If
  End Sub

  ''' <summary>
  ''' Deletes stale rows on every workstation. Example: with pSeconds 120, a row last seen three
  ''' minutes ago gives DATEDIFF 180 &gt; 120 and is removed. GetDate is the database server's clock
  ''' while LastSeen was written from the client's clock, so a skew between the two shifts the
  ''' cutoff.
  ''' </summary>
  Public Shared Sub ClearOlderThan(pSeconds As Long)

    If Not Enabled Then Exit Sub

    If SBOTools.IsB1HVersion Then
      SBOTools.AddLog("B1H not supported by clsDocMonitor.ClearOlderThan", 1)
      Exit Sub
    End If

    ' Like WriteOpen, this uses T-SQL (DATEDIFF, GetDate), hence the HANA exit above.
    Dim execQuery As String = "DELETE FROM ""@IXVINOR_DocOuverts"" WHERE DATEDIFF(s,U_LastSeen,GetDate())>" & pSeconds.ToString

    If UseADOcnx Then
      ADOcnx.Execute(execQuery)
    Else
      Dim oRecTmp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
      oRecTmp.DoQuery(execQuery)
      ObsaTix.Objets.ReleaseComObject(oRecTmp)
    End If
  End Sub

  ''' <summary>
  ''' Deletes this process's "SAP" rows and then rewrites one per form of type "149" showing a saved
  ''' document (OK, edit or update mode), so FirstSeen is reset to now on every tick. Between the
  ''' delete and the inserts, other sessions can briefly see no row. The series comes from item "88"
  ''' and the number from item "8", both converted implicitly to Long; a form whose items are
  ''' missing or whose values fail conversion is skipped by the Catch.
  ''' </summary>
  Public Shared Sub AutoActu()

    If Not Enabled Then Exit Sub

    Dim oForms As SAPbouiCOM.Forms = SBOapp.Forms
    Dim oForm As SAPbouiCOM.Form

    ClearForMyProcess("SAP")

    For lFormCount As Integer = 0 To oForms.Count - 1
      Try
        oForm = oForms.Item(lFormCount)
        If oForm.TypeEx = "149" Then
          If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE OrElse oForm.Mode = SAPbouiCOM.BoFormMode.fm_EDIT_MODE OrElse oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
            WriteOpen("SAP", CType(oForm.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Value, CType(oForm.Items.Item("8").Specific, SAPbouiCOM.EditText).Value)
          End If
        End If
      Catch ex As Exception
        'Rien à faire
      End Try
    Next
  End Sub

  ''' <summary>
  ''' Any failure of AutoActu goes to the status bar, and if even that fails, to a message box, so
  ''' an error never escapes the timer event.
  ''' </summary>
  Private Shared Sub Timer_Tick(sender As Object, e As EventArgs) Handles TimerAutoActu.Tick

    If Not Enabled Then Exit Sub

    Try
      If SBOapp IsNot Nothing Then
        AutoActu()
      End If
    Catch ex As Exception
      Try
        SBOTools.StatusBarSetText("clsDocMonitor : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
      Catch ex2 As Exception
        MsgBox("clsDocMonitor : " & ex.Message & ex.StackTrace & "; " & ex2.Message & ex2.StackTrace)
      End Try
    End Try
  End Sub

  ''' <summary>
  ''' A value of 0 or less stops the timer but keeps the object and its previous interval; a
  ''' positive value sets it in seconds, so 30 gives 30000 ms. While monitoring is disabled, nothing
  ''' here runs, so a timer already running is left as it is.
  ''' </summary>
  Public Shared Sub SetTimerAutoActu(pSeconds As Integer)

    If Not Enabled Then Exit Sub

    If TimerAutoActu Is Nothing Then
      TimerAutoActu = New System.Windows.Forms.Timer
    End If

    If pSeconds > 0 Then
      ' Interval is in milliseconds and must be positive, which the test above guarantees.
      TimerAutoActu.Interval = pSeconds * 1000
    End If
    TimerAutoActu.Enabled = (pSeconds > 0)
  End Sub

  ''' <summary>
  ''' Returns "" when monitoring is off, on HANA, or when no matching fresh row exists; otherwise it
  ''' returns a French sentence built from the first matching row only. pAppName keeps only that
  ''' application and pNotAppName excludes one, which is how the form handler separates "open in
  ''' SAP" from "open elsewhere". The caller's own rows are not excluded.
  ''' </summary>
  Public Shared Function GetOpenState(pSeries As Long, pDocNum As String, Optional pSecondsMax As Long = -1, Optional pGetSecondsMaxFromTimer As Boolean = True, Optional pAppName As String = "", Optional pNotAppName As String = "") As String

    If Not Enabled Then Return ""

    If SBOTools.IsB1HVersion Then
      SBOTools.AddLog("B1H not supported by clsDocMonitor.GetOpenState", 1)
      Return ""
    End If

    ' U_Series is compared without quotes here while U_DocNum is quoted.
    Dim execQuery As String = "SELECT * FROM ""@IXVINOR_DocOuverts"" WHERE ""U_Series""=" & pSeries.ToString & " AND ""U_DocNum""='" & Objets.StrClean(pDocNum, False) & "'"

    If pAppName <> "" Then
      execQuery &= " AND ""U_AppName""='" & Objets.StrClean(pAppName, False) & "'"
    End If

    If pNotAppName <> "" Then
      execQuery &= " AND ""U_AppName""<>'" & Objets.StrClean(pNotAppName, False) & "'"
    End If

    ' A pSecondsMax of 0 or more sets the freshness limit directly. Otherwise a running timer's
    ' interval is used, doubled since each row is only rewritten once per period: with 30000 ms,
    ' rows not refreshed for 60 seconds are ignored as stale.
    If pSecondsMax > -1 Then
      execQuery &= " AND DATEDIFF(s,U_LastSeen,GetDate())<" & pSecondsMax.ToString
    ElseIf pGetSecondsMaxFromTimer Then
      ' With no running timer and pSecondsMax left at -1, no age filter is added, so a row of any
      ' age still counts as open until something deletes it.
      If TimerAutoActu IsNot Nothing AndAlso TimerAutoActu.Enabled Then
        ' The division uses "/" and therefore gives a Double, which still prints as a whole number
        ' for intervals in whole seconds.
        execQuery &= " AND DATEDIFF(s,U_LastSeen,GetDate())<" & (2 * TimerAutoActu.Interval / 1000).ToString
      End If
    End If

    If UseADOcnx Then
      Dim oRecTmpADO As New ADODB.Recordset
      oRecTmpADO.Open(execQuery, ADOcnx)
      ' EOF right after Open means no row matched.
      If oRecTmpADO.EOF Then
        Return ""
      End If
      Return "Ce document est déjà ouvert par '" + oRecTmpADO.Fields("U_LoginWin").Value + "' dans " + oRecTmpADO.Fields("U_AppName").Value + " avec le login '" + oRecTmpADO.Fields("U_LoginSBO").Value + "' sur le poste '" + oRecTmpADO.Fields("U_HostName").Value + "'"
    Else
      Dim oRecTmp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
      oRecTmp.DoQuery(execQuery)
      If oRecTmp.EoF Then
        Return ""
      End If
      Return "Ce document est déjà ouvert par '" + oRecTmp.Fields.Item("U_LoginWin").Value + "' dans " + oRecTmp.Fields.Item("U_AppName").Value + " avec le login '" + oRecTmp.Fields.Item("U_LoginSBO").Value + "' sur le poste '" + oRecTmp.Fields.Item("U_HostName").Value + "'"
    End If
  End Function

  ''' <summary>
  ''' On the data load of a form of type "149", the before-action pass runs while the form still
  ''' shows the previous document and removes this form's row for it. The after-action pass runs
  ''' both checks for the newly loaded document, may show up to two message boxes, and either
  ''' disables item "1" or writes a fresh row. BubbleEvent is never set to False, so loading itself
  ''' is never cancelled.
  ''' </summary>
  Private Shared Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOapp.FormDataEvent

    If Not Enabled Then Exit Sub

    Try
      Try
        'Context
        If BusinessObjectInfo.FormTypeEx = "149" AndAlso BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then
          'Traitement
          Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(BusinessObjectInfo.FormUID)
          ' xVal turns the combo and edit texts into numbers before the conversion to Integer and
          ' Long.
          Dim iSerie As Integer = CInt(Objets.xVal(CType(oForm.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Value))
          Dim lDocNum As Long = CLng(Objets.xVal(CType(oForm.Items.Item("8").Specific, SAPbouiCOM.EditText).Value))
          If BusinessObjectInfo.BeforeAction Then
            ' A disabled item "1" means the form was blocked on load and skipped WriteOpen, so
            ' there is no row of this form to remove.
            If oForm.Items.Item("1").Enabled Then
              WriteClose(iSerie, lDocNum, "SAP")
            End If
          Else
            Dim sOpen As String = ""
            Dim bBlock As Boolean = False
            ' Re-enabled first because a blocked document leaves item "1" disabled on the same
            ' form, which would otherwise carry over to the next document loaded.
            oForm.Items.Item("1").Enabled = True
            ' Example: with this action at Informe and the other at Bloque, a document open in
            ' another SAP session only produces a message and gets its row, while one open in
            ' another application produces a message and is blocked without a row.
            If ActionOuvertureSAP_DevisDejaOuvertDansSAP <> en_TypeAction.Ignore Then
              sOpen = GetOpenState(iSerie, lDocNum, , True, "SAP")
              If sOpen <> "" Then
                SBOapp.MessageBox(sOpen)
                If ActionOuvertureSAP_DevisDejaOuvertDansSAP = en_TypeAction.Bloque Then
                  bBlock = True
                End If
              End If
            End If
            If ActionOuvertureSAP_DevisDejaOuvertDansAutre <> en_TypeAction.Ignore Then
              sOpen = GetOpenState(iSerie, lDocNum, , True, "", "SAP")
              If sOpen <> "" Then
                SBOapp.MessageBox(sOpen)
                If ActionOuvertureSAP_DevisDejaOuvertDansAutre = en_TypeAction.Bloque Then
                  bBlock = True
                End If
              End If
            End If
            If bBlock Then
              oForm.Items.Item("1").Enabled = False
            Else
              oForm.Items.Item("1").Enabled = True
              WriteOpen("SAP", iSerie, lDocNum)
            End If
          End If
        End If
      Catch ex As Exception
        ' The inner Catch reports on the status bar; the outer one catches a failure of that
        ' report itself.
        SBOTools.SetStatusBarMessage(AppName & " : SBOapp_FormDataEvent : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
      End Try
    Catch ex As Exception
      MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical, "Exception DocMonitor")
    End Try
  End Sub

  ''' <summary>
  ''' Before a form of type "149" closes or unloads, removes its row when it shows a saved document
  ''' (neither find nor add mode) with a non-empty number. The series and number texts pass
  ''' implicitly into WriteClose's Long parameters.
  ''' </summary>
  Private Shared Sub SBOapp_ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.ItemEvent

    If Not Enabled Then Exit Sub

    Try
      Try
        If pVal.FormTypeEx = "149" Then
          If (pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE OrElse pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD) And pVal.BeforeAction Then
            Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pVal.FormUID)
            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE AndAlso oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
              If CType(oForm.Items.Item("8").Specific, SAPbouiCOM.EditText).Value IsNot Nothing AndAlso CType(oForm.Items.Item("8").Specific, SAPbouiCOM.EditText).Value <> "" Then
                WriteClose(CType(oForm.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Value, CType(oForm.Items.Item("8").Specific, SAPbouiCOM.EditText).Value, "SAP")
              End If
            End If
          End If
        End If
      Catch ex As Exception
        SBOTools.SetStatusBarMessage(AppName & " : SBOapp_ItemEvent : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
      End Try
    Catch ex As Exception
      MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical, "Exception DocMonitor")
    End Try
  End Sub


  ''' <summary>
  ''' Before menu 1281 or 1282 (the standard Find and Add commands) runs on an active form of type
  ''' "149" showing a saved document, removes that document's row, since the form is about to leave
  ''' it. Unlike the item handler, there is no check for an empty number here.
  ''' </summary>
  Private Shared Sub SBOapp_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.MenuEvent
    If Not Enabled Then Exit Sub

    Try
      Try
        If pVal.BeforeAction Then
          If pVal.MenuUID = "1282" OrElse pVal.MenuUID = "1281" Then
            Dim oForms As SAPbouiCOM.Forms = SBOapp.Forms
            If SBOTools.SboActiveForm IsNot Nothing Then
              If SBOTools.SboActiveForm.TypeEx = "149" AndAlso SBOTools.SboActiveForm.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE AndAlso SBOTools.SboActiveForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                With SBOTools.SboActiveForm
                  WriteClose(CType(.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Value, CType(.Items.Item("8").Specific, SAPbouiCOM.EditText).Value, "SAP")
                End With
              End If
            End If
          End If
        End If
      Catch ex As Exception
        SBOTools.SetStatusBarMessage(AppName & " : SBOapp_MenuEvent : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
      End Try
    Catch ex As Exception
      MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical, "Exception DocMonitor")
    End Try
  End Sub

  ''' <summary>
  ''' The order matters: the application and company must exist before any query, and the actions
  ''' are assigned before the timer and the cleanup, because their setters recompute Enabled; with
  ''' both actions at Ignore, SetTimerAutoActu and ClearInexistantProcess then do nothing.
  ''' Exceptions from CheckInstall propagate out of Init.
  ''' </summary>
  Public Shared Sub Init(Optional pSBOApp As SAPbouiCOM.Application = Nothing, Optional pActionOuvertureSAP_DevisDejaOuvertDansSAP As en_TypeAction = en_TypeAction.Ignore, Optional pActionOuvertureSAP_DevisDejaOuvertDansAutre As en_TypeAction = en_TypeAction.Bloque, Optional pTimerAutoActu As Integer = -1, Optional pNotCheckInstall As Boolean = False, Optional pADOcnx As ADODB.Connection = Nothing)

    SBOTools.AddLog("clsDocMonitor.Init - Start", 4)

    'Déclaration de "SBOapp"
    SBOapp = pSBOApp
    ' Assigning SBOapp attaches the three event handlers, so the fallback also decides which
    ' application's events are monitored.
    If SBOapp Is Nothing Then
      SBOapp = SBOTools.SBOapp
    End If

    'Déclaration de "SBOcomp"
    If SBOcomp Is Nothing Then
      If SBOapp IsNot Nothing Then
        SBOcomp = SBOapp.Company.GetDICompany
      Else
        SBOcomp = SBOTools.SBOcomp
      End If

    End If

    ' Once a connection is given, UseADOcnx stays True for the rest of the session, since nothing
    ' in this class resets it.
    If pADOcnx IsNot Nothing Then
      ADOcnx = pADOcnx
      UseADOcnx = True
    End If

    'Controle de la présence des champs SBO
    If Not pNotCheckInstall AndAlso SBOcomp.UserName = "manager" Then
      CheckInstall()
    End If

    'Affèctation des actions
    ActionOuvertureSAP_DevisDejaOuvertDansSAP = pActionOuvertureSAP_DevisDejaOuvertDansSAP
    ActionOuvertureSAP_DevisDejaOuvertDansAutre = pActionOuvertureSAP_DevisDejaOuvertDansAutre

    'Parametrage du timer
    SetTimerAutoActu(pTimerAutoActu)

    'Efface les processus inexistants
    ClearInexistantProcess()

    SBOTools.AddLog("clsDocMonitor.Init - Done", 4)

  End Sub

#End Region

End Class
