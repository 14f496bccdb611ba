' Shared helpers on SBOTools connect the SAP Business One company (SBOcomp) and the UI application
' (SBOapp) to SQL Server, WinForms controls and forms. CreateHanaLinkedServer reads HANA
' connection settings from a user table and registers them as a SQL Server linked server. The list
' loaders fill empty combo boxes and checked lists from company tables or from the
' BoDataServerTypes enum names, which Str2ServerType and ServerType2Str convert back and forth.
' Three lookups parse the same embedded semicolon-separated resource, resObjectTypesNames.txt,
' into hashtables keyed by column 0 or by column 1. The rest builds address text from CRD1, routes
' licence-form item events to LicenseLib, and loads hidden XML forms before showing them.
Imports ObsaTix.Objets
Imports System.Xml
Imports System.IO
Imports System.Windows.Forms

Partial Public Class SBOTools

    ''' <summary>
    ''' Registers a linked server only when none of that name exists yet. It reads login, password,
    ''' server and port from the params row named after pAppname, builds an HDBODBC connection
    ''' string through the MSDASQL provider, maps every local login to the HANA user, and sets fixed
    ''' server options. It throws before creating anything when the params row is missing.
    ''' </summary>
    Public Shared Sub CreateHanaLinkedServer(ByVal pAppname As String, ByVal Adocn As ADODB.Connection, ByVal LinkedServerName As String)
        Dim LinkedServeParams As SAPbobsCOM.Recordset
        Dim UUK As Object
        Dim ADOS As ADODB.Recordset = Adocn.Execute("SELECT * FROM master..sysservers where srvname = '" & StrClean(LinkedServerName, False) & "'")
        ' An existing linked server is left untouched, so its stored credentials and options are
        ' not refreshed by a later call.
        If ADOS.EOF = False Then Exit Sub 'Déja exist??
        ' The edition text, for example "Enterprise Edition (64-bit)", picks the ODBC driver name
        ' further down.
        ADOS = Adocn.Execute("SELECT SERVERPROPERTY('Edition')")

        'Lecture Param Server
        LinkedServeParams = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' The value computed from the application name is passed with each stored password to
        ' StrDecrypt below.
        UUK = MD5(pAppname & "<UUK_KEY>", False)
        ' Only the first matching row is read.
        LinkedServeParams.DoQuery("Select * from [@IXVINOR_SBO_READPARAMS] where Name='" & StrClean(pAppname, False) & "'")
        If LinkedServeParams.EoF = False Then
            ' The server's name and provider string go in as parameters of the procedure.
            Dim AddLinkedServer As New ADODB.Command With {.ActiveConnection = Adocn, .CommandText = "EXEC master.dbo.sp_addlinkedserver @server = ?, @srvproduct = ?, @provider = N'MSDASQL', @provstr = ?"}
            If ADOS.Fields(0).Value.ToString.Contains("64-bit") = True Then
                ' Example provider string: "DRIVER={HDBODBC};UID=u;PWD=p;SERVERNODE=
                ' host:30015;DATABASE=" followed by the current company's database name.
                AddLinkedServer.Execute(Nothing, New Object() {LinkedServerName, LinkedServerName, "DRIVER={HDBODBC};UID=" & LinkedServeParams.Fields.Item("U_Login").Value.ToString & ";PWD=" & StrDecrypt(LinkedServeParams.Fields.Item("U_Password").Value.ToString, UUK, False) & ";SERVERNODE= " + LinkedServeParams.Fields.Item("U_Server").Value.ToString + ":" + LinkedServeParams.Fields.Item("U_Port").Value.ToString + ";DATABASE=" & SBOcomp.CompanyDB})
            Else
                ' Same string as the 64-bit branch, but with the 32-bit driver name.
                AddLinkedServer.Execute(Nothing, New Object() {LinkedServerName, LinkedServerName, "DRIVER={HDBODBC32};UID=" & LinkedServeParams.Fields.Item("U_Login").Value.ToString & ";PWD=" & StrDecrypt(LinkedServeParams.Fields.Item("U_Password").Value.ToString, UUK, False) & ";SERVERNODE= " + LinkedServeParams.Fields.Item("U_Server").Value.ToString + ":" + LinkedServeParams.Fields.Item("U_Port").Value.ToString + ";DATABASE=" & SBOcomp.CompanyDB})
            End If
            ' @locallogin NULL applies this mapping to all local logins, and @useself False makes
            ' them connect with the HANA user and decrypted password instead of their own
            ' credentials.
            Adocn.Execute("EXEC master.dbo.sp_addlinkedsrvlogin @rmtsrvname=N'" & StrClean(LinkedServerName, False) & "',@useself=N'False',@locallogin=NULL,@rmtuser=N'" & (StrClean(LinkedServeParams.Fields.Item("U_Login").Value.ToString, False) & "',@rmtpassword='" & StrClean(StrDecrypt(LinkedServeParams.Fields.Item("U_Password").Value.ToString, UUK, False), False)) & "'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName, False) & "', @optname=N'collation compatible', @optvalue=N'false'")
            ' 'data access' true lets queries reach HANA through this linked server, while rpc and
            ' rpc out stay off below.
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName, False) & "', @optname=N'data access', @optvalue=N'true'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName, False) & "', @optname=N'dist', @optvalue=N'false'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName, False) & "', @optname=N'pub', @optvalue=N'false'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName, False) & "', @optname=N'rpc', @optvalue=N'false'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName, False) & "', @optname=N'rpc out', @optvalue=N'false'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName, False) & "', @optname=N'sub', @optvalue=N'false'")
            ' A value of 0 for connect timeout, and for query timeout further down, defers to the
            ' server-wide default.
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName, False) & "', @optname=N'connect timeout', @optvalue=N'0'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName, False) & "', @optname=N'collation name', @optvalue=null")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName, False) & "', @optname=N'lazy schema validation', @optvalue=N'false'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName, False) & "', @optname=N'query timeout', @optvalue=N'0'")
            ' With 'use remote collation' true and collation name left null, remote columns keep
            ' their HANA collation.
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName, False) & "', @optname=N'use remote collation', @optvalue=N'true'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName, False) & "', @optname=N'remote proc transaction promotion', @optvalue=N'true'")

        Else
            ' No params row means nothing has been created yet, so no partial linked server is
            ' left behind.
            Throw New Exception("Paramètres insuffisants")
        End If
    End Sub

    ''' <summary>
    ''' Keeps only the enum names that contain MSSQL or HANA, as allowed by pSuppServType, and shows
    ''' them without their 4-character "dst_" prefix. For example, dst_MSSQL2012 becomes
    ''' "MSSQL2012", which Str2ServerType can map back.
    ''' </summary>
    Public Shared Sub CBLoadServerType(ByVal pCB As ComboBox, Optional ByVal pSuppServType As SupportedServerType = SupportedServerType.MSSQL)

        ' A combo that is already filled is left as is, so a later call with a different
        ' pSuppServType changes nothing.
        If pCB.Items.Count <> 0 Then Exit Sub

        Dim vS As String
        Dim i As Integer
        Dim rS As String() = [Enum].GetNames(GetType(SAPbobsCOM.BoDataServerTypes))
        For i = 0 To rS.Length - 1
            vS = rS(i)
            If (vS.Contains("MSSQL") AndAlso (pSuppServType = SupportedServerType.MSSQL OrElse pSuppServType = SupportedServerType.MSSQL_AND_HANA)) OrElse
               (vS.Contains("HANA") AndAlso (pSuppServType = SupportedServerType.HANA OrElse pSuppServType = SupportedServerType.MSSQL_AND_HANA)) Then
                pCB.Items.Add(vS.Substring(4))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds each warehouse name unchecked, in the order the query returns them, and only when the
    ''' list is empty. The recordset COM object is released afterwards.
    ''' </summary>
    Public Shared Sub CLBLoadStores(ByVal pCLB As CheckedListBox)
        If pCLB.Items.Count = 0 Then
            Dim RS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim srequete As String
            srequete = "SELECT ""WhsCode"", ""WhsName"" FROM ""OWHS"""
            RS.DoQuery(srequete)
            While Not RS.EoF
                pCLB.Items.Add(RS.Fields.Item("WhsName").Value.ToString, False)
                RS.MoveNext()
            End While
            ObsaTix.Objets.ReleaseComObject(RS)
        End If
    End Sub

    ''' <summary>
    ''' Lists the descriptions of the CUFD fields whose TableID matches idTable. Errors go to the
    ''' status bar instead of being thrown, and the recordset is released on both paths.
    ''' </summary>
    Public Shared Sub CLBLoadZU(ByVal pCLB As CheckedListBox, ByVal idTable As String)

        Dim rsZU As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim srequete As String
        Try
            If pCLB.Items.Count = 0 Then
                ' Single quotes are doubled, so "A'B" is sent as 'A''B'.
                srequete = "SELECT ""Descr"" FROM ""CUFD"" TZU WHERE TZU.""TableID"" = '" & Replace(idTable, "'", "''") & "'"
                rsZU.DoQuery(srequete)
                While rsZU.EoF = False
                    pCLB.Items.Add(rsZU.Fields.Item("Descr").Value.ToString, False)
                    rsZU.MoveNext()
                End While
            End If
            ObsaTix.Objets.ReleaseComObject(rsZU)
        Catch ex As Exception
            ObsaTix.Objets.ReleaseComObject(rsZU)
            SetStatusBarMessage("SBOTools : CLBLoadZU : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills an empty combo with every price list name from OPLN.
    ''' </summary>
    Public Shared Sub CBLoadListePrix(ByVal pCB As ComboBox)
        If pCB.Items.Count = 0 Then
            Dim RS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim srequete As String
            srequete = "SELECT ""ListName"" FROM ""OPLN"""
            RS.DoQuery(srequete)
            While Not RS.EoF
                pCB.Items.Add(RS.Fields.Item("ListName").Value.ToString)
                RS.MoveNext()
            End While
            ObsaTix.Objets.ReleaseComObject(RS)
        End If
    End Sub

    ''' <summary>
    ''' Inverse of ServerType2Str: "HANADB" parses as dst_HANADB. The match is case-sensitive, and
    ''' an unknown name makes Enum.Parse throw.
    ''' </summary>
    Public Shared Function Str2ServerType(ByVal pStr As String) As SAPbobsCOM.BoDataServerTypes
        Return CType([Enum].Parse(GetType(SAPbobsCOM.BoDataServerTypes), "dst_" & pStr), SAPbobsCOM.BoDataServerTypes)
    End Function

    Public Shared Function ServerType2Str(ByVal pType As SAPbobsCOM.BoDataServerTypes) As String
        ' A value with no enum name makes GetName return Nothing, so Substring fails.
        Return [Enum].GetName(GetType(SAPbobsCOM.BoDataServerTypes), pType).Substring(4)
    End Function

    ''' <summary>
    ''' Returns a table keyed by the string form of every BoObjectTypes value. Each value takes its
    ''' name from column 1 of the resource, or an empty name when missing. File keys that are not in
    ''' the enum are appended afterwards.
    ''' </summary>
    Public Shared Function GetObjectTypeList() As Hashtable
        Dim htR As New Hashtable()
        Try
            'Some Objtypes are not supported by the SboComp.GetBusinessObject() method
            'So we are compiliing a custom list
            Dim htObjectTyppes As New Hashtable 'Liste Spéciale de resObjectTypesNames.txt
            Dim srFile As New StreamReader(GetEmbeddedFile("resObjectTypesNames.txt"))
            Dim sTempLine As String

            sTempLine = srFile.ReadLine()
            ' The first line is read and discarded as a header.
            sTempLine = srFile.ReadLine

            ' A Nothing string compares equal to "" in VB, so the loop stops at end of file as
            ' well as at the first blank line.
            While sTempLine <> ""
                ' A duplicate key, or a line without a semicolon, throws here and is wrapped at
                ' the end of the method.
                htObjectTyppes.Add(sTempLine.Split(";"c)(0), sTempLine.Split(";"c)(1))
                sTempLine = srFile.ReadLine
            End While
            srFile.Close()

            'Standart SAP Object Types AS IN LIBRARY
            Dim t As Type
            ' throwOnError is False, so if the interop assembly isn't found, t is Nothing and
            ' GetValues throws into the outer Catch.
            t = Type.GetType("SAPbobsCOM.BoObjectTypes,Interop.SAPbobsCOM", False, True)
            Dim sK As String = "-1"
            Dim sV As String = ""
            Dim i As Integer
            For i = 0 To [Enum].GetValues(t).Length - 1
                sK = [Enum].GetValues(t)(i)
                Try
                    ' A missing key returns Nothing from Item, and ToString then throws, so the
                    ' Catch records an empty name instead.
                    sV = htObjectTyppes.Item(sK).ToString
                Catch ex As Exception
                    sV = ""
                    SetStatusBarMessage("ObjType " & sK & " est manquant dans le fichier resObjectTypesNames.txt", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                End Try
                htR.Add(sK, sV)
            Next

            'We add last items added in custom list.
            For Each sKey As String In htObjectTyppes.Keys
                ' Keys already added from the enum are skipped, which avoids a duplicate-key error
                ' on Add.
                If htR(sKey) Is Nothing Then
                    htR.Add(sKey, htObjectTyppes.Item(sKey).ToString)
                End If
            Next
        Catch ex As Exception
            ' The rethrow carries the original message and stack trace as text, but as a plain
            ' Exception.
            Throw New Exception("GetObjectTypeListe : " & ex.Message & vbCrLf & "StackTrace : " & ex.StackTrace)
        End Try
        Return htR
    End Function

    ''' <summary>
    ''' Maps an object name to its column-0 key, ignoring case because both the file names and the
    ''' input are uppercased. The table is built once and kept in the Static local for later calls.
    ''' An unknown name is returned unchanged, so with a row "K;Foo", "foo" gives "K" and "Bar"
    ''' gives "Bar".
    ''' </summary>
    Public Shared Function GetObjectTypeFromStrings(ByVal pStrObjectString As String) As String
        Static htTable As Hashtable
        If htTable Is Nothing Then
            htTable = New Hashtable
            Dim srFile As New StreamReader(GetEmbeddedFile("resObjectTypesNames.txt"))
            Dim sTempLine As String
            Dim sTab() As String

            sTempLine = srFile.ReadLine()
            sTempLine = srFile.ReadLine

            While sTempLine <> ""
                sTab = sTempLine.Split(";"c)
                htTable.Add(sTab(1).ToUpper, sTab(0))
                sTempLine = srFile.ReadLine
            End While
            srFile.Close()
        End If

        Try
            If htTable.ContainsKey(pStrObjectString.ToUpper) = True Then
                Return CType(htTable.Item(pStrObjectString.ToUpper), String)
            Else
                Return pStrObjectString
            End If
        Catch ex As Exception
            ' A Nothing argument fails on ToUpper and ends up here.
            Throw New Exception("GetObjectTypeFromStrings : L'objType " & pStrObjectString & " n'est pas définit dans le fichier")
        End Try
    End Function

    ''' <summary>
    ''' Looks up the row for an object-type key, stored as "column2|column3". Flag "1" treats
    ''' pStrObjectKey as a DocNum and resolves its DocEntry from table "O" &amp; column2. For
    ''' example, column2 "RDR" and key "1050" query ORDR WHERE DocNum = 1050. Flag "0" returns the
    ''' key unchanged.
    ''' </summary>
    Public Shared Function GetObjectKeyFromStrings(ByVal pStrObjectString As String, ByVal pStrObjectKey As String) As String
        Static htTable As Hashtable
        If htTable Is Nothing Then
            htTable = New Hashtable
            Dim srFile As New StreamReader(GetEmbeddedFile("resObjectTypesNames.txt"))
            Dim sTempLine As String
            Dim sTab() As String

            sTempLine = srFile.ReadLine()
            sTempLine = srFile.ReadLine

            While sTempLine <> ""
                sTab = sTempLine.Split(";"c)
                htTable.Add(sTab(0), sTab(2) & "|" & sTab(3)) 'SboMainTable|HaveDocStatus
                sTempLine = srFile.ReadLine
            End While
            srFile.Close()
        End If

        Try
            Dim sStatus As String
            sStatus = htTable.Item(pStrObjectString).ToString.Split("|"c)(1)
            If sStatus = "1" Then 'Doc with doc num
                ' Integer style accepts surrounding whitespace and a sign but no other characters.
                ' The number is formatted again with the invariant culture, so only the parsed
                ' value reaches the SQL.
                Dim lDocNum As Long = Long.Parse(pStrObjectKey, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)
                Return GetSelect("SELECT ""DocEntry"" FROM ""O" & htTable.Item(pStrObjectString).ToString.Split("|"c)(0) & """ WHERE ""DocNum"" = " & lDocNum.ToString(Globalization.CultureInfo.InvariantCulture))
            ElseIf sStatus = "0" Then 'Doc with a DocEntry
                Return pStrObjectKey
            Else
                Throw New Exception("GetObjectKeyFromStrings : L'objType " & pStrObjectString & " n'a pas de statut de document (0 ou 1) dans le fichier.")
            End If
        Catch ex As Exception
            ' Every failure in the Try ends with this same message, including an unknown type, a
            ' non-numeric DocNum and the flag error thrown above.
            Throw New Exception("GetObjectKeyFromStrings : L'objType " & pStrObjectString & " n'est pas définit dans le fichier")
        End Try
    End Function

#Region "Get Text Address"

    ''' <summary>
    ''' Reads the CRD1 row for the partner, address name and type, copies its parts into
    ''' clsAddressFormater and returns its text. It returns "" when no row matches. Using disposes
    ''' the manager even on the early return.
    ''' </summary>
    Public Shared Function GetAddressDescription(ByVal pCardCode As String, ByVal pAddressName As String, ByVal pAddressType As SAPbobsCOM.BoAddressType) As String
        Using oDiMGT As New DI.BusinessObjectManager(Nothing)
            Dim oRs As SAPbobsCOM.Recordset = oDiMGT.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim sReq As String
            sReq = "SELECT * FROM ""CRD1"" WHERE ""CardCode"" = '" & StrClean(pCardCode, False) & "'" + _
                                          " AND ""Address"" = '" & StrClean(pAddressName, False) & "'" + _
                                          " AND ""AdresType"" = '" & IIf(pAddressType = SAPbobsCOM.BoAddressType.bo_ShipTo, "S", "B") & "'"
            oRs.DoQuery(sReq)
            If oRs.EoF Then Return ""

            Dim TextAddress As New clsAddressFormater
            With TextAddress
                .Titre = pAddressName
                .NRue = GetStr(oRs.Fields.Item("StreetNo").Value, False)
                .Rue = GetStr(oRs.Fields.Item("Street").Value, False)
                .Batiments = GetStr(oRs.Fields.Item("Block").Value, False)
                .Ville = GetStr(oRs.Fields.Item("City").Value, False)
                .CP = GetStr(oRs.Fields.Item("ZipCode").Value, False)
                .District = GetStr(oRs.Fields.Item("County").Value, False)
                .CodeEtatFederal = GetStr(oRs.Fields.Item("State").Value, False)
                .CodePays = GetStr(oRs.Fields.Item("Country").Value, False)
                .NRue = GetStr(oRs.Fields.Item("StreetNo").Value, False)
                .BatimentsEtagePorte = GetStr(oRs.Fields.Item("Building").Value, False)
                .CodeLieuFonction = GetStr(oRs.Fields.Item("GlblLocNum").Value, False)
            End With
            Return TextAddress.ToString
        End Using
    End Function

    Partial Public Class clsAddressFormater
        ''' <summary>
        ''' Every field starts as "", so parts left unset never hold Nothing.
        ''' </summary>
        Public Rue As String = ""
        Public Ville As String = ""
        Public CP As String = ""
        Public District As String = ""
        Public CodeEtatFederal As String = ""
        Public EtatFederal As String = ""
        Public CodePays As String = ""
        Public Pays As String = ""
        Public Batiments As String = ""
        Public BatimentsEtagePorte As String = ""
        Public TypeAdresse As String = ""
        Public NRue As String = ""
        Public IdAdresse2 As String = ""
        Public IdAdresse3 As String = ""
        Public Prenom As String = ""
        Public DeuxiemePrenom As String = ""
        Public Nom As String = ""
        Public Titre As String = ""
        Public Poste As String = ""
        Public CodeLieuFonction As String = ""
        Private StringFormat As String = ""
        Private ResultString As String = ""
        ''' <summary>
        ''' Applies style letters in order: P capitalises the first character, U uppercases, O
        ''' lowercases. For example, ("paris","P") gives "Paris", and "UO" ends lowercase. An empty
        ''' pStr with P fails in Substring.
        ''' </summary>
        Private Function DoStyle(ByVal pStr As String, ByVal pStyle As String) As String
            Dim sResult As String = pStr
            If pStyle.Contains("P") Then sResult = sResult.Substring(0, 1).ToUpper & sResult.Substring(1)
            If pStyle.Contains("U") Then sResult = sResult.ToUpper
            If pStyle.Contains("O") Then sResult = sResult.ToLower
            Return sResult
        End Function
        Private iC As Integer = 0
        Private nC As Integer = 0
        Private LengthNextField As Integer = -1
    End Class

#End Region

#Region "Form Launch"
    ''' <summary>
    ''' Only item events of licence forms are forwarded, and BubbleEvent is passed ByRef so the
    ''' licence handler can cancel the event. Exceptions are shown in a message box and never reach
    ''' the UI API.
    ''' </summary>
    Private Shared Sub SBOapp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.ItemEvent
        Try
            If pVal.FormTypeEx = "IXVINOR_Licence" Then
                'Forms
                LicenseLib.FrmLicense_ItemEvent(FormUID, pVal, BubbleEvent)
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical, "Exception SBOTOOLS")
        End Try
    End Sub

    ''' <summary>
    ''' The caller sets AppName, XML and optionally ForceKeyName before calling Load. Load leaves
    ''' FormUID and Form set to the loaded form.
    ''' </summary>
    Private Class FormLoader
        Friend AppName As String
        Friend XML As XmlDocument
        Friend FormUID As String
        Friend Form As SAPbouiCOM.Form
        Friend ForceKeyName As String = ""

        Friend Sub Load()
            'Récupération du nom de l'uid
            FormUID = XML.SelectSingleNode("/Application/forms/action/form/@uid").Value
            'On rend le formulaire invisible jusqu'au chargement des settings.
            FormXMLSetVisible(XML, False)
            ' The XML was set to invisible just before, so the form is created hidden and the
            ' settings can be applied before the user sees it.
            SBOapp.LoadBatchActions(StrCleanInnerXML(XML.InnerXml, False))
            ' Must run after LoadBatchActions because it works on the form identified by FormUID,
            ' which exists only then.
            FormLoadSettings(AppName, FormUID, True, False, ForceKeyName)
            ' The form is fetched by the uid read from the XML, so the batch must have created a
            ' form with that uid.
            Form = SBOforms.Item(FormUID)
            ' The form is shown only now, once its settings are in place.
            Form.Visible = True
        End Sub
    End Class
#End Region

End Class
