' Opens a second DI API session for a stored alternate SAP user and offers metadata helpers for
' user tables, user fields, indexes, SQL objects, open forms and recordset columns. ConnectSboAlt
' reads credentials from a user table keyed by application code, prompting and saving them when
' absent, then copies server settings from SBOcomp into a new Company. Most UDF helpers uppercase
' the table name, add "@" to IXVINOR names, strip a leading "U_" from the field alias, and query
' CUFD case-insensitively. The Rename, Remove and Resize helpers find the field through GetFieldID
' before calling the DI metadata object. Every recordset or metadata object created here is
' released through ReleaseComObject before returning.
Imports System.Xml
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ObsaTix.Objets

Partial Public Class SBOTools

#Region "Vars SBO Object"
    ''' <summary>
    ''' Stays Nothing until a ConnectSboAlt call connects, and is reset to Nothing when a connection
    ''' attempt fails.
    ''' </summary>
    Private Shared _SBOcomp_Alt As SAPbobsCOM.Company

    ''' <summary>La session DI de l'utilisateur alternatif ouverte par ConnectSboAlt</summary>
    Public Shared ReadOnly Property SBOcomp_Alt As SAPbobsCOM.Company
        Get
            Return _SBOcomp_Alt
        End Get
    End Property
#End Region

#Region "Vars de gestion d'erreur"
#End Region

#Region "Connexion alternative"
    Public Shared Sub ConnectSboAlt(Optional pAppName As String = "")
        ' Runs first so that SQLLogin and SQLPassword can be read further down when the main
        ' session does not use trusted login.
        CheckSQLInfo()
        Dim oRset As SAPbobsCOM.Recordset
        Dim pCode As String
        Dim pMD5Key As String
        oRset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        pCode = pAppName
        ' An empty pAppName falls back to the application's product name, so each application
        ' keeps its own credential row.
        If pCode = "" Then pCode = My.Application.Info.ProductName
        ' The key comes from MD5 over the code and a fixed suffix. Passwords are written with
        ' StrCrypt and read with StrDecrypt under the same key, so changing the code or the suffix
        ' makes stored passwords unreadable.
        pMD5Key = MD5(pCode & "K¨.", False)

        ' Ensures the credential table with its UserSAP and PassSAP columns exists before it is
        ' queried.
        InitAlphaUserTable("IXVINOR_SBOTALTCNXPRM", "Connexion alternative SBOTools", "UserSAP", "PassSAP")
        oRset.DoQuery("Select * from ""@IXVINOR_SBOTALTCNXPRM"" where ""Code""='" & StrClean(pCode) & "'")
        If oRset.EoF Then
            Dim frmConBD As AskSqlCon
            frmConBD = New AskSqlCon
            frmConBD.Text = "Connexion alternative pour " & pAppName
            frmConBD.LabLog.Text = "Code utilisateur SAP"
            frmConBD.LabPass.Text = "Mots de passe"
            ' Cancelling the dialog raises an exception, so callers get either a connection
            ' attempt or an error and never a silent return.
            If frmConBD.ShowDialog = Windows.Forms.DialogResult.OK Then
                oRset.DoQuery("DELETE FROM ""@IXVINOR_SBOTALTCNXPRM"" where ""Code""='" & StrClean(pCode) & "'")
                ' The row is deleted and then inserted again, so each code holds at most one row.
                ' Only the password is encrypted; the user code is stored as typed.
                oRset.DoQuery("INSERT INTO ""@IXVINOR_SBOTALTCNXPRM"" (""Code"", ""Name"", ""U_UserSAP"", ""U_PassSAP"") VALUES ('" & StrClean(pCode) & "','" & StrClean(pCode) & "','" & StrClean(frmConBD.tSQLLogin.Text) & "','" & StrClean(StrCrypt(frmConBD.tSqlPass.Text, pMD5Key)) & "')")
                ' Calls itself so the newly saved row goes through the normal connect branch
                ' below.
                ConnectSboAlt(pAppName)
            Else
                Throw New Exception("Connexion alternative non définie")
            End If
        Else
            Dim oCompAlt As SAPbobsCOM.Company
            oCompAlt = New SAPbobsCOM.Company
            If oCompAlt.Connected = True Then
                oCompAlt.Disconnect()
            End If
            ' The alternate session targets the same server, license server, language and company
            ' database as the main session; only the SAP user differs.
            oCompAlt.DbServerType = SBOcomp.DbServerType
            oCompAlt.Server = SBOcomp.Server
            oCompAlt.UseTrusted = SBOcomp.UseTrusted
            oCompAlt.LicenseServer = SBOcomp.LicenseServer
            oCompAlt.language = SBOcomp.language
            oCompAlt.CompanyDB = SBOcomp.CompanyDB
            If Not oCompAlt.UseTrusted Then
                oCompAlt.DbUserName = SQLLogin
                oCompAlt.DbPassword = SQLPassword
            End If
            oCompAlt.UserName = oRset.Fields.Item("U_UserSAP").Value.ToString
            oCompAlt.Password = StrDecrypt(oRset.Fields.Item("U_PassSAP").Value.ToString, pMD5Key)
            ' Connect returns 0 on success, and only then is the new session published through
            ' SBOcomp_Alt.
            If oCompAlt.Connect = 0 Then
                _SBOcomp_Alt = oCompAlt
            Else
                _SBOcomp_Alt = Nothing
                oCompAlt.GetLastError(LastErrorNum, LastErrorString)
                ' A "Resource error" gets extra advice about clearing a temp folder before it is
                ' shown to the user.
                If LastErrorString = "Resource error" Then LastErrorString &= " (essayez de supprimer le répertoire %TEMP%\SM_OBS_DLL et relancez SAP Business One)"
                MsgBox("Une erreur est survenue à l'établissement de la connexion : " & LastErrorString)
                ' Deleting the row after a failed connect makes the recursive call prompt for
                ' credentials again. Because of this the method keeps asking until a connect
                ' succeeds or the user cancels.
                oRset.DoQuery("DELETE FROM ""@IXVINOR_SBOTALTCNXPRM"" where ""Code""='" & StrClean(pCode) & "'")
                ConnectSboAlt(pAppName)
            End If
        End If
    End Sub
#End Region

#Region "Gestion des UDT / UDF"
    ''' <summary>
    ''' Name comparison ignores case. The loop stops on the last index without testing it, and the
    ''' return line tests whichever index it reached. With tables A, B, C and "c", i moves from 0 to
    ''' 2, and Item(2) matches.
    ''' </summary>
    Public Shared Function UDTExists(pNomTable As String) As Boolean
        Dim i As Integer
        Dim nbTables As Integer = SBOcomp.UserTables.Count
        If nbTables > 0 Then
            i = 0
            Do While i < nbTables - 1 And Not (SBOcomp.UserTables.Item(i).TableName.ToUpper = pNomTable.ToUpper)
                i += 1
            Loop
            Return SBOcomp.UserTables.Item(i).TableName.ToUpper = pNomTable.ToUpper
        End If
        Return False
    End Function

    ''' <summary>
    ''' Late-bound: works on any object whose UserFields.Fields collection exposes Name. "MyFld" is
    ''' normalised to "U_MYFLD" before the scan. The loop has the same stop-then-test shape as
    ''' UDTExists.
    ''' </summary>
    Public Shared Function UDFExists(pSBO_Objet As Object, pNomUDF As String) As Boolean
        Dim i, nbChamps As Integer
        Dim sNomUDF As String = pNomUDF.ToUpper
        If Not sNomUDF.StartsWith("U_") Then
            sNomUDF = "U_" & sNomUDF
        End If
        nbChamps = CInt(pSBO_Objet.UserFields.Fields.Count)
        If nbChamps > 0 Then
            i = 0
            Do While i < nbChamps - 1 And Not (pSBO_Objet.UserFields.Fields.Item(i).Name.ToString.ToUpper = sNomUDF)
                i += 1
            Loop
            Return pSBO_Objet.UserFields.Fields.Item(i).Name.ToString.ToUpper = sNomUDF
        End If
        Return False
    End Function

    ''' <summary>
    ''' CUFD stores the alias without "U_", so the prefix is stripped. Only names starting with
    ''' IXVINOR or OPT1 get "@" added; any other user table must be passed with its "@".
    ''' </summary>
    Public Shared Function UDFExists(pTable As String, pNomUDF As String) As Boolean
        Dim sNomUDF As String
        Dim sTable As String = pTable.ToUpper
        If sTable.StartsWith("IXVINOR") OrElse sTable.StartsWith("OPT1") Then
            sTable = "@" & sTable
        End If
        sNomUDF = pNomUDF.ToUpper.Trim
        If sNomUDF.StartsWith("U_") Then
            sNomUDF = sNomUDF.Substring(2)
        End If
        Dim oRset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim bResult As Boolean
        ' Returns True as soon as any CUFD row matches. Both sides are uppercased, so stored case
        ' does not matter.
        oRset.DoQuery("SELECT 1 FROM ""CUFD"" WHERE UPPER(""TableID"") =UPPER('" & StrClean(sTable) & "') AND UPPER(""AliasID"") =UPPER('" & StrClean(sNomUDF) & "')")
        bResult = Not oRset.EoF
        ObsaTix.Objets.ReleaseComObject(oRset)
        Return bResult
    End Function

    ''' <summary>
    ''' Returns False for a type not covered by the Select Case, because the function then ends
    ''' without a Return.
    ''' </summary>
    Public Shared Function SQL_ObjectExist(pName As String, pType As Sql_Object_Type) As Boolean
        ' Static locals keep the ADO connection and database name between calls. The connection is
        ' rebuilt only when the main session's company database differs from the cached one.
        Static oCnx As ADODB.Connection = Nothing
        Static sDB As String = ""
        If sDB = "" OrElse sDB <> SBOcomp.CompanyDB Then
            oCnx = GetADOcnx()
            sDB = SBOcomp.CompanyDB
        End If
        Select Case pType
            Case Sql_Object_Type.Vue
                Return ADO.ViewExists(sDB, pName)
            Case Sql_Object_Type.Fonction
                Return ADO.FunctionExists(sDB, pName)
            Case Sql_Object_Type.Procedure
                Return ADO.ProcExists(sDB, pName)
            Case Sql_Object_Type.Table
                Return CBool(ADO.TableExists(sDB, pName))
            Case Sql_Object_Type.TableType
                Return ADO.TableTypeExists(sDB, pName)
        End Select
    End Function

    ''' <summary>
    ''' Unlike UDFExists, only IXVINOR tables get "@" added here. Table, field and value are all
    ''' compared case-insensitively.
    ''' </summary>
    Public Shared Function ValidValueExists(pTable As String, pNomUDF As String, pValue As String) As Boolean
        Dim sNomUDF As String
        Dim sTable As String = pTable.ToUpper
        If sTable.StartsWith("IXVINOR") Then
            sTable = "@" & sTable
        End If
        sNomUDF = pNomUDF.ToUpper.Trim
        If sNomUDF.StartsWith("U_") Then
            sNomUDF = sNomUDF.Substring(2)
        End If
        Dim oRset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim bResult As Boolean
        ' Joins the value list (UFD1) to the field definition (CUFD) on table and field id. The
        ' value must be one of the valid values defined for that exact field.
        oRset.DoQuery("SELECT 1 FROM ""CUFD"" INNER JOIN ""UFD1"" ON ""UFD1"".""TableID""=""CUFD"".""TableID"" AND ""UFD1"".""FieldID""=""CUFD"".""FieldID"" WHERE UPPER(""CUFD"".""TableID"")=UPPER('" & StrClean(sTable) & "') AND UPPER(""CUFD"".""AliasID"")=UPPER('" & StrClean(sNomUDF) & "')AND UPPER(""UFD1"".""FldValue"")=UPPER('" & StrClean(pValue) & "')")
        bResult = Not oRset.EoF
        ObsaTix.Objets.ReleaseComObject(oRset)
        Return bResult
    End Function

    Public Shared Function IndexExists(pTable As String, pIndexName As String) As Boolean
        Dim bResult As Boolean
        Dim oRset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Tries the name as given first, then with "@" added, so both "IXVINOR_X" and "@IXVINOR_X"
        ' find the same key.
        oRset.DoQuery("select * from ""OUKD""  where UPPER(""TableName"") = UPPER('" & StrClean(pTable) & "') and UPPER(""KeyName"") =UPPER('" & StrClean(pIndexName) & "')")
        If oRset.EoF Then
            oRset.DoQuery("select * from ""OUKD""  where UPPER(""TableName"") = UPPER('@" & StrClean(pTable) & "') and UPPER(""KeyName"") =UPPER('" & StrClean(pIndexName) & "')")
        End If
        bResult = Not oRset.EoF
        ObsaTix.Objets.ReleaseComObject(oRset)
        Return bResult
    End Function

    ''' <summary>
    ''' Returns the DI Add code, with 0 meaning success. A leading comma counts as no comma, so the
    ''' whole string is used as a single alias.
    ''' </summary>
    Public Shared Function CreateIndex(pTable As String, pIndexName As String, pUserFields As String, Optional pUnique As Boolean = False) As Integer
        Dim iResult As Integer
        Dim oKey As SAPbobsCOM.UserKeysMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        oKey.TableName = pTable.ToUpper
        oKey.KeyName = pIndexName
        If pUserFields.IndexOf(",") < 1 Then
            oKey.Elements.ColumnAlias = pUserFields
        Else
            Dim tChamps() As String
            Dim i As Integer
            tChamps = pUserFields.Split(","c)
            ' Each alias except the last is written to the current element and followed by Add,
            ' which opens a new element. The last alias fills that element without another Add.
            ' "U_A, U_B, U_C" gives three key columns.
            For i = 0 To tChamps.Length - 2
                oKey.Elements.ColumnAlias = tChamps(i).Trim
                oKey.Elements.Add()
            Next
            oKey.Elements.ColumnAlias = tChamps(tChamps.Length - 1).Trim
        End If
        If pUnique Then
            oKey.Unique = SAPbobsCOM.BoYesNoEnum.tYES
        Else
            oKey.Unique = SAPbobsCOM.BoYesNoEnum.tNO
        End If
        iResult = oKey.Add()
        ObsaTix.Objets.ReleaseComObject(oKey)
        Return iResult
    End Function

    ''' <summary>
    ''' Returns the Update code. A table that is not found also returns 0, the same value a
    ''' successful update gives, so callers cannot tell the two apart.
    ''' </summary>
    Public Shared Function RenameUDT(pTable As String, pNewDesc As String) As Integer
        Dim iResult As Integer
        Dim oUDT As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        If oUDT.GetByKey(pTable) Then
            oUDT.TableDescription = pNewDesc
            iResult = oUDT.Update()
        Else
            iResult = 0
        End If
        ObsaTix.Objets.ReleaseComObject(oUDT)
        Return iResult
    End Function

    ''' <summary>
    ''' Same return rules as RenameUDT: the Remove code, or 0 when GetByKey finds no table under
    ''' that name.
    ''' </summary>
    Public Shared Function RemoveUDT(pTable As String) As Integer
        Dim iResult As Integer
        Dim oUDT As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        If oUDT.GetByKey(pTable) Then
            iResult = oUDT.Remove()
        Else
            iResult = 0
        End If
        ObsaTix.Objets.ReleaseComObject(oUDT)
        Return iResult
    End Function

    Public Shared Function RenameUDF(pTable As String, pNomUDF As String, pNewDesc As String) As Integer
        Dim iResult As Integer
        Dim oUDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        Dim sTable As String = pTable.ToUpper
        If sTable.StartsWith("IXVINOR") Then
            sTable = "@" & sTable
        End If
        ' GetFieldID returns -1 for an unknown field, which makes GetByKey fail. The already
        ' prefixed "@IXVINOR…" name does not start with "IXVINOR", so GetFieldID does not prefix
        ' it again.
        If oUDF.GetByKey(sTable, GetFieldID(sTable, pNomUDF)) Then
            oUDF.Description = pNewDesc
            iResult = oUDF.Update()
        Else
            iResult = 0
        End If
        ObsaTix.Objets.ReleaseComObject(oUDF)
        Return iResult
    End Function

    ''' <summary>
    ''' Uses the same lookup as RenameUDF. The result is the Remove code, or 0 when the field is not
    ''' found.
    ''' </summary>
    Public Shared Function RemoveUDF(pTable As String, pNomUDF As String) As Integer
        Dim iResult As Integer
        Dim oUDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        Dim sTable As String = pTable.ToUpper
        If sTable.StartsWith("IXVINOR") Then
            sTable = "@" & sTable
        End If
        If oUDF.GetByKey(sTable, GetFieldID(sTable, pNomUDF)) Then
            iResult = oUDF.Remove()
        Else
            iResult = 0
        End If
        ObsaTix.Objets.ReleaseComObject(oUDF)
        Return iResult
    End Function

    ''' <summary>
    ''' Changes only EditSize. The result is the Update code, or 0 when the field is not found.
    ''' </summary>
    Public Shared Function ResizeUDF(pTable As String, pNomUDF As String, pNewsize As Integer) As Integer
        Dim iResult As Integer
        Dim oUDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        Dim sTable As String = pTable.ToUpper
        If sTable.StartsWith("IXVINOR") Then
            sTable = "@" & sTable
        End If
        If oUDF.GetByKey(sTable, GetFieldID(sTable, pNomUDF)) Then
            oUDF.EditSize = pNewsize
            iResult = oUDF.Update()
        Else
            iResult = 0
        End If
        ObsaTix.Objets.ReleaseComObject(oUDF)
        Return iResult
    End Function

    ''' <summary>
    ''' The name is compared case-insensitively exactly as passed, with no "@" added. Returns
    ''' Nothing when OUTB has no matching row.
    ''' </summary>
    Public Shared Function GetUDTDescription(pTable As String) As String
        Dim sResult As String
        Dim oRset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRset.DoQuery("Select ""Descr"" from ""OUTB"" where UPPER(""TableName"")=UPPER('" & StrClean(pTable) & "')")
        If oRset.EoF Then
            sResult = Nothing
        Else
            sResult = CStr(oRset.Fields.Item(0).Value)
        End If
        ObsaTix.Objets.ReleaseComObject(oRset)
        Return sResult
    End Function

    ''' <summary>
    ''' Returns Nothing when the field is unknown. IXVINOR and OPT1 tables get "@" the same way as
    ''' in UDFExists.
    ''' </summary>
    Public Shared Function GetUDFDescription(pTable As String, pNomUDF As String) As String
        Dim sResult, sNomUDF As String
        Dim sTable As String = pTable.ToUpper
        If sTable.StartsWith("IXVINOR") OrElse sTable.StartsWith("OPT1") Then
            sTable = "@" & sTable
        End If
        sNomUDF = pNomUDF.ToUpper.Trim
        If sNomUDF.StartsWith("U_") Then
            sNomUDF = sNomUDF.Substring(2)
        End If
        Dim oRset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRset.DoQuery("SELECT ""Descr"" FROM CUFD WHERE UPPER(""TableID"")=UPPER('" & StrClean(sTable) & "') AND UPPER(""AliasID"")=UPPER('" & StrClean(sNomUDF) & "') ")
        If oRset.EoF Then
            sResult = Nothing
        Else
            sResult = CStr(oRset.Fields.Item(0).Value)
        End If
        ObsaTix.Objets.ReleaseComObject(oRset)
        Return sResult
    End Function

    ''' <summary>
    ''' Returns -1 when the field is unknown, otherwise CUFD's SizeID. Unlike UDFExists, OPT1 names
    ''' get no "@" here.
    ''' </summary>
    Public Shared Function GetUDFSize(pTable As String, pNomUDF As String) As Integer
        Dim iResult As Integer
        Dim sNomUDF As String
        Dim sTable As String = pTable.ToUpper
        If sTable.StartsWith("IXVINOR") Then
            sTable = "@" & sTable
        End If
        sNomUDF = pNomUDF.ToUpper.Trim
        If sNomUDF.StartsWith("U_") Then
            sNomUDF = sNomUDF.Substring(2)
        End If
        Dim oRset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRset.DoQuery("SELECT ""SizeID"" FROM ""CUFD"" WHERE UPPER(""TableID"")=UPPER('" & StrClean(sTable) & "') AND UPPER(""AliasID"")=UPPER('" & StrClean(sNomUDF) & "')")
        If oRset.EoF Then
            iResult = -1
        Else
            iResult = CInt(oRset.Fields.Item(0).Value)
        End If
        ObsaTix.Objets.ReleaseComObject(oRset)
        Return iResult
    End Function

    ''' <summary>
    ''' Returns -1 when the field is unknown, which makes the GetByKey calls in RenameUDF, RemoveUDF
    ''' and ResizeUDF fail. Only names starting with IXVINOR get "@".
    ''' </summary>
    Public Shared Function GetFieldID(pTable As String, pNomUDF As String) As Integer
        Dim iResult As Integer
        Dim sNomUDF As String
        Dim sTable As String = pTable.ToUpper
        If sTable.StartsWith("IXVINOR") Then
            sTable = "@" & sTable
        End If
        sNomUDF = pNomUDF.ToUpper.Trim
        If sNomUDF.StartsWith("U_") Then
            sNomUDF = sNomUDF.Substring(2)
        End If
        Dim oRset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRset.DoQuery("SELECT ""FieldID"" FROM ""CUFD"" WHERE UPPER(""TableID"")=UPPER('" & StrClean(sTable) & "') AND UPPER(""AliasID"")=UPPER('" & StrClean(sNomUDF) & "')")
        If oRset.EoF Then
            iResult = -1
        Else
            iResult = CInt(oRset.Fields.Item(0).Value)
        End If
        ObsaTix.Objets.ReleaseComObject(oRset)
        Return iResult
    End Function
#End Region

#Region "Gestion des formulaires"
    ''' <summary>
    ''' Uses the same stop-then-test scan as UDTExists, but over the open forms and matching
    ''' UniqueID exactly, case included.
    ''' </summary>
    Public Shared Function FormExists(pFormUID As String) As Boolean
        Dim i As Integer = 0
        Do While i < SBOforms.Count - 1 And Not (SBOforms.Item(i).UniqueID = pFormUID)
            i += 1
        Loop
        Return SBOforms.Item(i).UniqueID = pFormUID
    End Function

    ''' <summary>
    ''' Matches TypeEx exactly, with the same scan shape as FormExists.
    ''' </summary>
    Public Shared Function FormTypeExists(pFormType As String) As Boolean
        Dim i As Integer = 0
        Do While i < SBOforms.Count - 1 And Not (SBOforms.Item(i).TypeEx = pFormType)
            i += 1
        Loop
        Return SBOforms.Item(i).TypeEx = pFormType
    End Function

    ''' <summary>
    ''' Counts the open forms of the type, then asks for that occurrence. With two forms of type
    ''' "139" open, it returns the second. The type must be numeric because of CInt.
    ''' </summary>
    Public Shared Function GetLastFormByType(pFormType As String) As SAPbouiCOM.Form
        Dim i As Integer = 0
        Dim nbForms As Integer = 0
        Do While i < SBOforms.Count
            If SBOforms.Item(i).TypeEx = pFormType Then
                nbForms += 1
            End If
            i += 1
        Loop
        Return SBOforms.GetFormByTypeAndCount(CInt(pFormType), nbForms)
    End Function

    ''' <summary>
    ''' Polls until pTimeOut seconds have passed. DoEvents lets the UI create the form between
    ''' checks. Returns a boxed True or False. When pActive is set, the active form must have that
    ''' type; otherwise any open form of that type is enough.
    ''' </summary>
    Public Shared Function WaitForm(pFormType As String, Optional pActive As Boolean = False, Optional pTimeOut As Integer = 5) As Object
        Dim bFound As Boolean
        Dim dFin As Date
        Dim sMsg As String
        dFin = Now.AddSeconds(pTimeOut)
        Do While Now <= dFin
            System.Windows.Forms.Application.DoEvents()
            If pActive Then
                bFound = SboActiveForm IsNot Nothing AndAlso SboActiveForm.TypeEx = pFormType
            Else
                bFound = FormTypeExists(pFormType)
            End If
            If bFound Then
                Return True
            End If
        Loop
        sMsg = "L'attente d'une fenêtre "
        If pActive Then
            sMsg &= "active "
        End If
        sMsg = sMsg & "de type " & pFormType & " a expiré. (TimeOut=" & pTimeOut.ToString & " secondes)"
        ' A timeout is logged at level 2 and not raised, so the caller has to check the returned
        ' value.
        AddLog(sMsg, 2)
        Return False
    End Function

    Public Shared Function DBSourceExists(pFormUID As String, pDBDatasource As String) As Boolean
        ' Checked first because the scan below always reads an item and needs at least one data
        ' source.
        If SBOforms.Item(pFormUID).DataSources.DBDataSources.Count = 0 Then
            Return False
        End If
        Dim i As Integer = 0
        ' Table names are trimmed and uppercased on both sides before the same stop-then-test
        ' scan.
        Do While i < SBOforms.Item(pFormUID).DataSources.DBDataSources.Count - 1 And Not (SBOforms.Item(pFormUID).DataSources.DBDataSources.Item(i).TableName.ToUpper.Trim = pDBDatasource.ToUpper.Trim)
            i += 1
        Loop
        Return SBOforms.Item(pFormUID).DataSources.DBDataSources.Item(i).TableName.ToUpper.Trim = pDBDatasource.ToUpper.Trim
    End Function

    ''' <summary>
    ''' "OITM.ItemCode" gives table "OITM" and field "ITEMCODE" and requires both LinkedTable and
    ''' Name to match. A name without a dot, or with the dot first, matches on field name only.
    ''' Returns the first matching column index, or -1 when none matches.
    ''' </summary>
    Public Shared Function GetFieldIndex(pName As String, pTb As SAPbobsCOM.Recordset) As Integer
        Dim i As Integer
        Dim sChamp, sTable As String
        If pName.IndexOf(".") > 0 Then
            sTable = pName.Substring(0, pName.IndexOf(".")).ToUpper
            sChamp = pName.Substring(pName.IndexOf(".") + 1).ToUpper
        Else
            sTable = ""
            sChamp = pName.ToUpper
        End If
        i = 0
        Do While i < pTb.Fields.Count
            If (pTb.Fields.Item(i).LinkedTable.ToUpper = sTable Or sTable = "") And pTb.Fields.Item(i).Name.ToUpper = sChamp Then
                Return i
            End If
            i += 1
        Loop
        Return -1
    End Function
#End Region
End Class
