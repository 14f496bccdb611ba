Imports System.Windows.Forms
Imports System.Xml
Imports ObsaTix

Partial Public Class LicenseLib

    ''' <summary>
    ''' Clé RSA à utiliser pour décrypter la signature.
    ''' </summary>
    Shared RSAPublicKey As String = "BgIAAACkAABSU0ExAAQAAAEAAQBxVjAqW9z4OWj49fc0kPDF7ovVWjE4GhldcLjZQlZyoOKey5rpZWeBn4Ybn5EiAiV7/JzOe6QFf5dbGV1+/PBR2pCd/oGa89JQviCPE0/4qo9j4qNSDjbkpoJ6DocwQTB84pXPK1BFR9RcxJyyUFCDwZAqe13LKxaq61614CqR1Q=="
    ''' <summary>
    ''' URL du serveur de licences.
    ''' </summary>
    Shared BaseURL As String = "http://licenses.vendor.example/"

    ''' <summary>
    ''' Line separator for license payloads: ImporteLicence splits the downloaded or file text on
    ''' it, and IsSignatureValid joins the fields with it to rebuild the signed message, so both
    ''' sides must agree on CRLF.
    ''' </summary>
    Const S As String = vbCrLf
    ''' <summary>
    ''' Result of CheckLicense. ForValidate is set only by LoadFromReg to mean "signature present
    ''' but not yet checked"; CheckLicense never returns it, because it resets the status before
    ''' running its checks.
    ''' </summary>
    Public Enum enLicenseStatut
        Valid = 0
        Corrupted = 1
        Empty = 2
        Expired = 3
        InvalidUser = 4
        InvalidInstallNr = 5
        TooManyUsers = 6
        ForValidate = 7
    End Enum
    ''' <summary>
    ''' Values start at 1, so a LicenceLocation of 0 means no storage has been chosen yet;
    ''' ShowFrmLicense and ShowWindowsFrmLicense test for that 0 to pick their own default.
    ''' </summary>
    Public Enum en_StorageType
        Database = 1 'Utile pour être vérifié par les utilisateurs licences

        Registre = 2 'Utile pour les services
    End Enum

    Private Const PosCompany As Integer = 0
    Private Const PosInstallNr As Integer = 1
    Private Const PosLogiciel As Integer = 2
    Private Const PosNbUsers As Integer = 3
    Private Const PosExpire As Integer = 4
    Private Const PosOptions As Integer = 5

    ''' <summary>
    ''' Storage last used by CheckLicense; ImporteLicence saves to the database only when this
    ''' equals Database, so 0 or Registre both write to the registry.
    ''' </summary>
    Shared LicenceLocation As LicenseLib.en_StorageType = 0

    Private Shared _AppName As String = Application.ProductName

    ''' <summary>
    ''' Field name for the per-user license flag in OUSR. Left keeps 18 characters, and the prefix
    ''' takes 11, so only the first 7 characters of the application name count. Example:
    ''' "My-Addon-X" gives "IXVINOR_LicMy_Addo".
    ''' </summary>
    Private Shared _ZUName_sans_U As String = Left("IXVINOR_Lic" & _AppName.Replace("-", "_"), 18)
    ''' <summary>
    ''' Same name with the "U_" prefix. CheckInstall creates the field under the bare name, while
    ''' the OUSR queries in CheckLicense use this prefixed form as the column.
    ''' </summary>
    Private Shared _ZUName_avec_U As String = "U_" & _ZUName_sans_U

    Public Shared Property AppName() As String
        Get
            Return _AppName
        End Get
        Set(value As String)
            ' Both field names are recomputed on every assignment, so changing AppName, including
            ' through LoadFromReg or ImporteLicence, also changes which OUSR column is checked and
            ' created.
            _AppName = value
            _ZUName_sans_U = Left("IXVINOR_Lic" & _AppName.Replace("-", "_"), 18)
            _ZUName_avec_U = "U_" & _ZUName_sans_U
        End Set
    End Property

    Private Shared _NbUsers As Integer

    Public Shared ReadOnly Property NbUsers() As Integer
        Get
            Return _NbUsers
        End Get
    End Property

    Private Shared _ExpirationDate As Date

    Public Shared ReadOnly Property ExpirationDate() As Date
        Get
            Return _ExpirationDate
        End Get
    End Property

    Private Shared _Statut As enLicenseStatut

    Public Shared ReadOnly Property Statut() As enLicenseStatut
        Get
            Return _Statut
        End Get
    End Property

    Private Shared _Options As String

    Public Shared ReadOnly Property Options() As String
        Get
            Return _Options
        End Get
    End Property

    Private Shared _InstallNr As String

    Public Shared ReadOnly Property InstallNr() As String
        Get
            Return _InstallNr
        End Get
    End Property

    ''' <summary>
    ''' Text that followed "sign=" in the imported payload, kept as is and persisted with the other
    ''' fields so the signature can be checked again on every later CheckLicense.
    ''' </summary>
    Private Shared _Signature As String

    ''' <summary>
    ''' Loads the public key once, before any shared member is used, so every later
    ''' RSAVerifySignature call has a key.
    ''' </summary>
    Shared Sub New()
        RSALoadKeys(RSAPublicKey)
    End Sub

    Friend Shared Sub LoadFromReg()
        ' The name is read under the current AppName key and then assigned through the property,
        ' which also refreshes the OUSR field names. All later reads in this method use the
        ' updated AppName.
        AppName = GlobalGetSetting(AppName, "Licence", "Name", _AppName, Nothing)
        _InstallNr = GlobalGetSetting(AppName, "Licence", "InstallNr", "", Nothing)
        _NbUsers = GlobalGetSetting(AppName, "Licence", "NbUsers", 0, Nothing)
        ' A missing date falls back to 1980, so a registry entry without a date fails the expiry
        ' test in CheckLicense once its signature passes.
        _ExpirationDate = Str2DateFr(GlobalGetSetting(AppName, "Licence", "ExpirationDate", "01/01/1980 00:00:00", Nothing))
        _Options = GlobalGetSetting(AppName, "Licence", "Options", "", Nothing)
        _Signature = GlobalGetSetting(AppName, "Licence", "Signature", "", Nothing)

        ' Status is decided only by whether a signature is stored: Empty makes CheckLicense return
        ' at once, ForValidate lets it run the full checks.
        If GlobalGetSetting(AppName, "Licence", "Signature", "", Nothing) = "" Then
            _Statut = enLicenseStatut.Empty
        Else
            _Statut = enLicenseStatut.ForValidate
        End If
    End Sub

    Friend Shared Sub SaveInDb()
        Dim oRset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim r As String
        ' Removes any earlier row for this application before inserting, so the table keeps one
        ' license per application. Names are compared with '-' replaced by '_' on both sides.
        oRset.DoQuery("DELETE FROM ""@IXVINOR_LIC"" WHERE REPLACE(""Name"",'-','_')='" & StrClean(_AppName.Replace("-", "_"), False) & "'")

        ' The next Code is the highest numeric Code plus one. Example: codes 1, 2 and 7 give "8".
        ' When the query returns no row, NewCode stays "0".
        oRset.DoQuery("select MAX(CAST(""Code"" as int)) from ""@IXVINOR_LIC"" ")
        Dim NewCode As String = "0"
        If oRset.EoF = False Then
            NewCode = (oRset.Fields.Item(0).Value + 1).ToString
        End If
        ' The expiry is written as yyyyMMdd for the date field created in CheckInstall. The other
        ' values pass through StrClean and ValClean before being put into the SQL text.
        r = "INSERT INTO ""@IXVINOR_LIC"" (""Code"", ""Name"", ""U_InstallNr"", ""U_NbUsers"", ""U_Expire"", ""U_Options"", ""U_Signature"") VALUES ( '" & NewCode & "', '" & StrClean(_AppName, False) _
            & "', '" & StrClean(_InstallNr, False) & "', " & ValClean(_NbUsers, False, True) & ", '" & Format(_ExpirationDate, "yyyyMMdd") & "', '" & StrClean(_Options, False) & "', '" & StrClean(_Signature, False) & "')"
        oRset.DoQuery(r)

        ObsaTix.Objets.ReleaseComObject(oRset)
    End Sub

    Friend Shared Sub SaveInReg()
        GlobalSaveSetting(AppName, "Licence", "Name", _AppName, Nothing)
        GlobalSaveSetting(AppName, "Licence", "InstallNr", _InstallNr, Nothing)
        GlobalSaveSetting(AppName, "Licence", "NbUsers", _NbUsers, Nothing)
        GlobalSaveSetting(AppName, "Licence", "ExpirationDate", Date2StrFr(_ExpirationDate), Nothing)
        GlobalSaveSetting(AppName, "Licence", "Options", _Options, Nothing)
        GlobalSaveSetting(AppName, "Licence", "Signature", _Signature, Nothing)
    End Sub

    ''' <summary>
    ''' Expects the payload lines, then CRLF, then "sign=" and the signature. A missing marker, or
    ''' one at position 0, is rejected. The fields are stored only after RSAVerifySignature accepts
    ''' the payload, and are then saved to the storage chosen by LicenceLocation.
    ''' </summary>
    Friend Shared Sub ImporteLicence(ByVal pDataAvecSign As String)
        Dim a As String = pDataAvecSign
        If pDataAvecSign.IndexOf("sign=") < 1 Then Throw New Exception("Invalid license data")
        _Signature = a.Substring(a.IndexOf("sign=") + "sign=".Length)
        ' Cuts the payload just before the separator that precedes "sign=". Example:
        ' "*\r\nN1\r\nApp\r\n5\r\n31/12/2030\r\nX\r\nsign=AbC" gives signature "AbC" and a payload
        ' that ends at "X".
        a = a.Substring(0, a.IndexOf("sign=") - S.Length)
        If RSAVerifySignature(a, _Signature) Then

            Dim Values() As String = Split(a, S)
            ' Assigning through the property makes the license's software name the new AppName,
            ' which also renames the registry key and the OUSR field used from then on.
            AppName = Values(PosLogiciel)
            _InstallNr = Values(PosInstallNr)
            _NbUsers = Values(PosNbUsers)
            _ExpirationDate = Str2DateFr(Values(PosExpire))
            _Options = Values(PosOptions)
        Else
            Throw New Exception("Invalid license data")
        End If

        If LicenceLocation = en_StorageType.Database Then
            SaveInDb()
        Else
            SaveInReg()
        End If
    End Sub

    ''' <summary>
    ''' Re-reads the just-saved license with CheckLicense and tells the user the outcome, through
    ''' the SAP message box when a UI connection exists, otherwise through a Windows message box.
    ''' </summary>
    Friend Shared Sub VerifieImport()
        Dim r As String = ""
        Select Case CheckLicense(LicenceLocation)
            Case enLicenseStatut.Valid
                ' When the registry is used without a company connection, CheckLicense skips the
                ' installation-number test, so the message warns that this check is still to come.
                If LicenceLocation = en_StorageType.Registre AndAlso SBOcomp Is Nothing Then
                    r = "La licence a été correctement validée. Attention, le numéro d'installation ne pourra être vérifié que lors de la connection aux bases de données SAP."

                Else
                    r = "La licence a été correctement validée."
                End If

            ' InvalidUser is reached only after signature, installation number, expiry and user
            ' count have passed, so the license itself is accepted and only the current user's
            ' flag is missing.
            Case enLicenseStatut.InvalidUser
                r = "La licence a été correctement validée." & vbCrLf & "Veuillez affecter la licence aux utilisateurs puis relancer " & AppName
            Case Else
                r = "La licence n'est pas valide."
        End Select

        If r <> "" Then
            If SBOapp Is Nothing = False Then
                SBOapp.MessageBox(r, , "Ok")
            Else
                MsgBox(r, , AppName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the signed message from the loaded fields in payload order, first as a license for
    ''' any company ("*"), then for the given company. Changing the formatting of NbUsers or of the
    ''' date would stop existing signatures from matching.
    ''' </summary>
    Private Shared Function IsSignatureValid(Optional CompanyName As String = Nothing) As Boolean
        Dim CoreMessage As String = S & _InstallNr & S & _AppName & S & NbUsers.ToString & S & Date2StrFr(ExpirationDate) & S & Options
        'Verifie la signature
        If RSAVerifySignature("*" & CoreMessage, _Signature) Then Return True

        If CompanyName Is Nothing = False Then
            Return RSAVerifySignature(CompanyName & CoreMessage, _Signature)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Loads the license from the given storage and runs the checks in a fixed order: signature,
    ''' installation number, expiry, user count, current user. The first failure sets the status and
    ''' returns. Every exit releases the recordset. The Database path needs SBOcomp to be set,
    ''' because it reads CompanyName and runs queries without testing for Nothing.
    ''' </summary>
    Public Shared Function CheckLicense(Optional ByVal pReadFrom As en_StorageType = en_StorageType.Database) As enLicenseStatut

        Dim oRset As SAPbobsCOM.Recordset = Nothing
        ' Recorded so that later imports and the form helpers use the same storage as this check.
        LicenceLocation = pReadFrom
        If SBOcomp Is Nothing = False Then oRset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Select Case pReadFrom
            Case en_StorageType.Database
                LoadFromDB()
            Case en_StorageType.Registre
                LoadFromReg()
        End Select

        If _Statut = enLicenseStatut.Empty Then
            If oRset Is Nothing = False Then ObsaTix.Objets.ReleaseComObject(oRset)
            Return _Statut
        Else

            'on vérifie maintenant la licence elle-même et non le statut retournée par le loadfromBD
            _Statut = enLicenseStatut.Empty
        End If

        If pReadFrom = en_StorageType.Database Then
            'Verifie la signature
            If Not IsSignatureValid(SBOcomp.CompanyName) Then
                ' A company name containing "TEST" in any case turns a signature failure into a
                ' warning only, and the checks go on; any other company gets Corrupted.
                If SBOcomp.CompanyName.ToUpper.IndexOf("TEST") >= 0 Then
                    'Opérations sur une base de test
                    If SBOapp Is Nothing = False Then
                        SBOapp.MessageBox(AppName & " : Base de TEST détectée. Votre licence permet l'utilisation d'une base de test. Cette base de données ne doit pas être utilisée en production.", , "Ok")
                    Else
                        MsgBox(AppName & " : Base de TEST détectée. Votre licence permet l'utilisation d'une base de test. Cette base de données ne doit pas être utilisée en production.")
                    End If
                Else
                    _Statut = enLicenseStatut.Corrupted
                    If oRset Is Nothing = False Then ObsaTix.Objets.ReleaseComObject(oRset)
                    Return _Statut
                End If
            End If
        Else
            ' In registry mode the company-specific signature can be tried only when a company
            ' connection exists; otherwise only the "*" form is accepted.
            Dim TempValidity As Boolean = False
            If Not SBOcomp Is Nothing Then
                TempValidity = IsSignatureValid(SBOcomp.CompanyName)
            Else
                TempValidity = IsSignatureValid()
            End If

            If Not TempValidity Then
                _Statut = enLicenseStatut.Corrupted
                If oRset Is Nothing = False Then ObsaTix.Objets.ReleaseComObject(oRset)
                Return _Statut
            End If
        End If

        'Verifie le numéro d'installation
        If Not SBOcomp Is Nothing Then
            ' Test companies skip the installation-number comparison. The number comes from the UI
            ' connection when there is one, else from the CINF table.
            If Not SBOcomp.CompanyName.ToUpper().Contains("TEST") Then
                Dim strDbInstallNr As String = ""

                If Not SBOapp Is Nothing Then
                    strDbInstallNr = CType(SBOapp.Company, SAPbouiCOM.Company).InstallationId
                Else

                    oRset.DoQuery("select  ""InstallNo""  from CINF ")
                    If oRset.EoF = False Then strDbInstallNr = oRset.Fields.Item(0).Value
                End If
                ' Plain string comparison, so the license number must match exactly, with the same
                ' case and spacing as reported by SAP.
                If strDbInstallNr <> _InstallNr Then 'reinstallation du service ou autre ?
                    _Statut = enLicenseStatut.InvalidInstallNr
                    If oRset Is Nothing = False Then ObsaTix.Objets.ReleaseComObject(oRset)
                    Return _Statut
                End If
            End If
        End If

        'Test si pas expiré
        If ExpirationDate <= Now.AddDays(-1) Then
            _Statut = enLicenseStatut.Expired
            If oRset Is Nothing = False Then ObsaTix.Objets.ReleaseComObject(oRset)
            Return _Statut
        ElseIf (ExpirationDate - Now).TotalDays < 15 AndAlso pReadFrom = en_StorageType.Database Then
            If SBOapp Is Nothing = False Then
                SBOapp.MessageBox("Attention la licence de " & AppName & " va expirer dans " & CInt((ExpirationDate - Now).TotalDays).ToString & " jours", , "Ok")
            Else
                MsgBox("Attention la licence de " & AppName & " va expirer dans " & CInt((ExpirationDate - Now).TotalDays).ToString & " jours")
            End If
        End If

        'On verifie que les utilisateurs sont bien activés
        If pReadFrom = en_StorageType.Database Then
            ' Counts flagged users, leaving out the SUPPORT account. Example: NbUsers 5 with six
            ' flagged users gives TooManyUsers; five flagged users pass.
            oRset.DoQuery("SELECT Count(*) FROM OUSR WHERE """ & _ZUName_avec_U & """='Y' AND UPPER(""USER_CODE"")<>'SUPPORT' ")
            If oRset.Fields.Item(0).Value > NbUsers Then
                'il y a trop d'utilisateurs
                _Statut = enLicenseStatut.TooManyUsers
                If oRset Is Nothing = False Then ObsaTix.Objets.ReleaseComObject(oRset)
                Return _Statut
            End If

            'On verifie que SES utilisateurs sont bien activés
            If SBOcomp.UserName.ToUpper <> "SUPPORT" Then
                oRset.DoQuery("SELECT 1 FROM OUSR WHERE """ & _ZUName_avec_U & """='Y' AND ""USER_CODE""='" & StrClean(SBOcomp.UserName, False) & "'")
                If oRset.EoF Then
                    'l'utilisateur n'a pas de licence
                    _Statut = enLicenseStatut.InvalidUser
                    If oRset Is Nothing = False Then ObsaTix.Objets.ReleaseComObject(oRset)
                    Return _Statut
                End If
            End If
        End If


        _Statut = enLicenseStatut.Valid
        If oRset Is Nothing = False Then ObsaTix.Objets.ReleaseComObject(oRset)
        Return _Statut
    End Function

    ''' <summary>
    ''' Builds the SAP license form from the embedded SRF, gives it a new UID, fills it with the
    ''' cached license values and registers the event filter. Any error ends up in the status bar
    ''' rather than being thrown.
    ''' </summary>
    Public Shared Sub ShowFrmLicense()
        If LicenceLocation = 0 Then
            LicenceLocation = en_StorageType.Database
        End If
        Dim FormUID As String
        Dim oSBOXmlDocument As New XmlDocument
        Dim oFilters As SAPbouiCOM.EventFilters

        ' Static, so each call makes a distinct form UID: "IXVINOR_Licence1", then
        ' "IXVINOR_Licence2", and so on.
        Static Compteur As Integer = 1

        Try

            FormUID = "IXVINOR_Licence" & Compteur.ToString
            Compteur += 1


            oSBOXmlDocument = LoadAndCleanSRF(GetEmbeddedFile("frmLicence.srf"))
            ' Replaces the image folder path written in the SRF with the application path, so the
            ' form's pictures are loaded from where the program runs.
            oSBOXmlDocument.InnerXml = StrCleanInnerXML(oSBOXmlDocument.InnerXml.Replace("E:\Dev\Common_Library\trunk\Images\", AppPath(True)), False)
            oSBOXmlDocument.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID

            FormXMLLoadSettings(AppName, oSBOXmlDocument, True, False, "")

            SBOapp.LoadBatchActions(StrCleanInnerXML(oSBOXmlDocument.InnerXml, False))

            'Ici il faut rafraichir les données
            FrmLicense_Refresh(FormUID)
            oFilters = New SAPbouiCOM.EventFilters
            oFilters.Add(SAPbouiCOM.BoEventTypes.et_ALL_EVENTS).AddEx("IXVINOR_Licence")
            SBOapp.SetFilter(oFilters)
        Catch ex As Exception
            SetStatusBarMessage(AppName & " : ShowFrmLicense : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", , True)
        End Try
    End Sub

    ''' <summary>
    ''' Windows-only counterpart used when there is no SAP UI; it defaults to registry storage and
    ''' shows FrmLicServ modally.
    ''' </summary>
    Public Shared Sub ShowWindowsFrmLicense()
        If LicenceLocation = 0 Then
            LicenceLocation = en_StorageType.Registre
        End If
        Dim X As New FrmLicServ()
        X.FrmLicServ_Refresh()
        X.ShowDialog()
    End Sub

    ''' <summary>
    ''' Copies the cached license values into the form labels. The status label is dark red by
    ''' default and turns green only for Valid; ForValidate and any other status show "-".
    ''' </summary>
    Friend Shared Sub FrmLicense_Refresh(ByVal pFormUID As String)
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim oItems As SAPbouiCOM.Items = oForm.Items

        CType(oItems.Item("lSociete").Specific, SAPbouiCOM.StaticText).Caption = SBOcomp.CompanyName
        ' Shows the installation number of the running SAP system, not the one stored in the
        ' license.
        CType(oItems.Item("lInstallNr").Specific, SAPbouiCOM.StaticText).Caption = CType(SBOapp.Company, SAPbouiCOM.Company).InstallationId
        CType(oItems.Item("lNbUsers").Specific, SAPbouiCOM.StaticText).Caption = NbUsers.ToString
        CType(oItems.Item("lDateExpir").Specific, SAPbouiCOM.StaticText).Caption = Format(ExpirationDate, "dd/MM/yyyy")
        oItems.Item("lStatus").ForeColor = RGB(128, 0, 0)
        Select Case Statut
            Case enLicenseStatut.Valid
                oItems.Item("lStatus").ForeColor = RGB(0, 128, 0)
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "Valide"
            Case enLicenseStatut.Empty
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "Licence absente"
            Case enLicenseStatut.Corrupted
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "Licence corrompue"
            Case enLicenseStatut.Expired
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "Licence expirée"
            Case enLicenseStatut.InvalidInstallNr
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "Numéro d'installation incorrect"
            Case enLicenseStatut.InvalidUser
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "L'utilisateur n'a pas de licence"
            Case enLicenseStatut.TooManyUsers
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "Licence affectée à trop d'utilisateurs"
            Case Else
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "-"
        End Select
        oForm.Title = "Licence " & AppName
    End Sub

    ''' <summary>
    ''' Creates the license table, its fields and the per-user OUSR flag field when they are
    ''' missing. Each failure throws with the SDK error text. Modif is set to True only when
    ''' something was created and is never reset to False here.
    ''' </summary>
    Public Shared Sub CheckInstall(ByRef Modif As Boolean)
        Dim oCompany As SAPbobsCOM.Company = SBOcomp
        Dim lRetCode As Integer


        'Création de la table IXVINOR_Lic
        If UDTExists("IXVINOR_Lic") = False Then
            Dim oUserTablesMD As SAPbobsCOM.UserTablesMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTablesMD.TableName = "IXVINOR_Lic"
            oUserTablesMD.TableDescription = "Licences add-ons Editeur"
            oUserTablesMD.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            lRetCode = oUserTablesMD.Add
            If lRetCode <> 0 Then Throw New Exception("Impossible de créer la table IXVINOR_Lic : " & oCompany.GetLastErrorDescription)
            ObsaTix.Objets.ReleaseComObject(oUserTablesMD)
            Modif = True
        End If

        'Creation des Champs dans la table IXVINOR_Lic
        If UDFExists("IXVINOR_Lic", "InstallNr") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_Lic"
            oUserFieldsMD.Name = "InstallNr"
            oUserFieldsMD.Description = "Numéro d'installation"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 30
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then Throw New Exception("Impossible de créer le champ 'InstallNr' pour la table 'IXVINOR_Lic' : " & oCompany.GetLastErrorDescription)
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            Modif = True
        End If

        If UDFExists("IXVINOR_Lic", "NbUsers") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_Lic"
            oUserFieldsMD.Name = "NbUsers"
            oUserFieldsMD.Description = "Nombre d'utilisateurs"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then Throw New Exception("Impossible de créer le champ 'NbUsers' pour la table 'IXVINOR_Lic' : " & oCompany.GetLastErrorDescription)
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            Modif = True
        End If

        If UDFExists("IXVINOR_Lic", "Expire") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_Lic"
            oUserFieldsMD.Name = "Expire"
            oUserFieldsMD.Description = "Date d'expiration"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Date
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then Throw New Exception("Impossible de créer le champ 'Expire' pour la table 'IXVINOR_Lic' : " & oCompany.GetLastErrorDescription)
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            Modif = True
        End If

        If UDFExists("IXVINOR_Lic", "Options") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_Lic"
            oUserFieldsMD.Name = "Options"
            oUserFieldsMD.Description = "Options"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then Throw New Exception("Impossible de créer le champ 'Options' pour la table 'IXVINOR_Lic' : " & oCompany.GetLastErrorDescription)
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            Modif = True
        End If

        If UDFExists("IXVINOR_Lic", "Signature") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_Lic"
            oUserFieldsMD.Name = "Signature"
            oUserFieldsMD.Description = "Signature"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then Throw New Exception("Impossible de créer le champ 'Signature' pour la table 'IXVINOR_Lic' : " & oCompany.GetLastErrorDescription)
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            Modif = True
        End If

        If UDFExists("OUSR", _ZUName_sans_U) = False Then

            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OUSR"
            oUserFieldsMD.Name = _ZUName_sans_U
            oUserFieldsMD.Description = "Licence " & AppName
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1

            ' The first valid value is committed with ValidValues.Add; "N" is written into the row
            ' that Add opens and goes in with the field itself.
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Activée"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non activée"

            lRetCode = oUserFieldsMD.Add
            If lRetCode <> 0 Then Throw New Exception("Impossible de créer le champ '" & _ZUName_sans_U & "' pour la table 'OUSR' : " & oCompany.GetLastErrorDescription)

            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)

            Modif = True
        End If

    End Sub

    ''' <summary>
    ''' Normalises the number and downloads the payload from the license server, then imports it.
    ''' Example: "AB-12 io-l" becomes "ab12101", as dashes and spaces are removed, i and l become 1,
    ''' and o becomes 0.
    ''' </summary>
    Friend Shared Sub HttpGetLicense(ByVal pNumber As String)
        Try
            Dim strLicence As String
            Dim strNumber As String = pNumber.ToLower.Replace("-", "").Replace(" ", "").Replace("i", "1").Replace("l", "1").Replace("o", "0")
            Dim myRequest As Net.HttpWebRequest = Net.WebRequest.Create(BaseURL & "data/" & strNumber)
            Dim oReadStream As System.IO.StreamReader
            Dim oResponseStream As Net.HttpWebResponse

            myRequest.Timeout = 10000 '10 secondes
            oResponseStream = myRequest.GetResponse
            ' The response is decoded as ISO-8859-1 and trimmed before import, so leading or
            ' trailing blank lines do not end up in the payload.
            oReadStream = New System.IO.StreamReader(oResponseStream.GetResponseStream(), System.Text.Encoding.GetEncoding("iso-8859-1"))
            strLicence = oReadStream.ReadToEnd.Trim

            ImporteLicence(strLicence)

        Catch ex As Exception

            ' Any error whose message contains "404" is reported as an invalid license number.
            ' Every other error, including those from ImporteLicence, is thrown again with only
            ' its message.
            If ex.Message.Contains("404") Then 'Répertoire inexistant => mauvais numéro : Licencer erronée
                Throw New Exception("Numéro de licence invalide")
            End If
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sends a license request for the current company and installation. It returns True only when
    ''' the trimmed reply is exactly "Ok"; network errors are thrown to the caller.
    ''' </summary>
    Friend Shared Function SndDemande(EMail As String, Optional Demo As Boolean = False) As Boolean
        Dim strUrl As String = BaseURL & "reqlic.php?e=" & EMail _
             & "&a=" & AppName _
             & "&c=" & SBOcomp.CompanyName _
             & "&i=" & SBOapp.Company.InstallationId _
             & "&d="
        If Demo Then
            strUrl = strUrl & "Y"
        Else
            strUrl = strUrl & "N"
        End If

        Dim myRequest As Net.HttpWebRequest = Net.WebRequest.Create(strUrl)
        Dim oReadStream As System.IO.StreamReader
        Dim oResponseStream As Net.HttpWebResponse
        Dim CettePage As String
        myRequest.Timeout = 10000 '10 secondes
        oResponseStream = myRequest.GetResponse
        oReadStream = New System.IO.StreamReader(oResponseStream.GetResponseStream())
        CettePage = oReadStream.ReadToEnd.Trim

        Return CettePage = "Ok"
    End Function
    ''' <summary>
    ''' Service variant: it sends "*" as the company, which requests a license of the any-company
    ''' form accepted by IsSignatureValid, and uses the installation id given by the caller.
    ''' </summary>
    Friend Shared Function SndServiceDemande(EMail As String, installationId As String, Optional Demo As Boolean = False) As Boolean
        Dim strUrl As String = BaseURL & "reqlic.php?e=" & EMail _
             & "&a=" & AppName _
             & "&c=" & "*" _
             & "&i=" & installationId _
             & "&d="
        If Demo Then
            strUrl = strUrl & "Y"
        Else
            strUrl = strUrl & "N"
        End If

        Dim myRequest As Net.HttpWebRequest = Net.WebRequest.Create(strUrl)
        Dim oReadStream As System.IO.StreamReader
        Dim oResponseStream As Net.HttpWebResponse
        Dim CettePage As String
        myRequest.Timeout = 10000 '10 secondes
        oResponseStream = myRequest.GetResponse
        oReadStream = New System.IO.StreamReader(oResponseStream.GetResponseStream())
        CettePage = oReadStream.ReadToEnd.Trim

        Return CettePage = "Ok"
    End Function

    ''' <summary>
    ''' Acts only after the event has run. Clicks are dispatched by item UID, and the button "2" or
    ''' closing the form exits the whole application.
    ''' </summary>
    Public Shared Sub FrmLicense_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        If pEvent.BeforeAction = False Then
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_CLICK Then
                If pEvent.ItemUID = "bActiver" Then
                    bValider_Click(pFormUID)
                End If

                If pEvent.ItemUID = "bParcourir" Then
                    bParcourir_Click(pFormUID)
                End If

                If pEvent.ItemUID = "bImporter" Then
                    bImporter_Click(pFormUID)
                End If

                If pEvent.ItemUID = "bDemande" Then
                    bDemande_Click(pFormUID)
                End If

                If pEvent.ItemUID = "bDemo" Then
                    bDemo_Click(pFormUID)
                End If

                If pEvent.ItemUID = "2" Then
                    Application.Exit()
                End If
            End If

            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                Application.Exit()
            End If
        End If
    End Sub

    Private Shared Sub bValider_Click(ByVal pFormUID As String)
        Try
            Dim sLicence As String = CType(SBOforms.Item(pFormUID).Items.Item("tLicNumber").Specific, SAPbouiCOM.EditText).Value
            ' The length is measured before normalisation, so dashes and spaces count toward the
            ' 32 characters.
            If sLicence.Length < 32 Then
                SBOapp.MessageBox("Numéro de licence invalide", , "Ok")
                Exit Sub
            End If
            ' Download, verify and refresh run in this order, so the form shows the status that
            ' VerifieImport has just computed.
            HttpGetLicense(sLicence)

            VerifieImport()
            FrmLicense_Refresh(pFormUID)

        Catch ex As Exception
            SBOapp.MessageBox(ex.Message, , "Ok")
        End Try
    End Sub
    ''' <summary>
    ''' Shows an animated hint bubble and pumps messages for 91 rounds of 10 ms so it can appear,
    ''' then opens the file dialog. The chosen path goes into tLicFile. The bubble is dismissed only
    ''' when the user confirms a file.
    ''' </summary>
    Private Shared Sub bParcourir_Click(ByVal pFormUID As String)
        Dim Dlg As OpenFileDialog

        'Affichage des messages
        Dim myMsg As New frmMessageBulle
        myMsg.frmMessageBulle_Load(Nothing, Nothing)
        myMsg.OpaciteNominale = 128

        myMsg.SetOpacite(0)
        myMsg.Top = (Screen.PrimaryScreen.WorkingArea.Height - myMsg.Height - 100)
        myMsg.Left = (Screen.PrimaryScreen.WorkingArea.Width - myMsg.Width) / 2 - 200

        With myMsg
            .SetInfos("Veuillez sélectionner le fichier de licence")
            myMsg.BackGround_Move((Screen.PrimaryScreen.WorkingArea.Width - myMsg.Width) / 2, (Screen.PrimaryScreen.WorkingArea.Height - myMsg.Height - 100), 3)
            myMsg.GoUp()
            myMsg.TopMost = True
            myMsg.Show()
            Dim i As Integer = 0
            Do
                Application.DoEvents()
                System.Threading.Thread.Sleep(10)
                i += 1
            Loop Until i > 90
        End With

        Dlg = New OpenFileDialog
        Dlg.Title = "Sélectionner le fichier de licence"
        Dlg.Filter = "Tous les fichiers (*.*)|*.*"
        Dlg.AutoUpgradeEnabled = False

        If Dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            CType(SBOforms.Item(pFormUID).Items.Item("tLicFile").Specific, SAPbouiCOM.EditText).Value = Dlg.FileName
            Dlg.Dispose()
            myMsg.GoAway()
        End If
    End Sub
    Private Shared Sub bImporter_Click(ByVal pFormUID As String)
        Try
            ' Reads the file named in tLicFile and imports it. Import, format and verification
            ' errors all end in the message box.
            ImporteLicence(FileRead(CType(SBOforms.Item(pFormUID).Items.Item("tLicFile").Specific, SAPbouiCOM.EditText).Value, False, True, Nothing, True))
            VerifieImport()
            FrmLicense_Refresh(pFormUID)

        Catch ex As Exception
            SBOapp.MessageBox(ex.Message, , "Ok")
        End Try
    End Sub
    Private Shared Sub bDemande_Click(ByVal pFormUID As String)
        Try
            Dim sAddress As String = CType(SBOforms.Item(pFormUID).Items.Item("tEmailDmd").Specific, SAPbouiCOM.EditText).Value
            ' Minimal address check: the text needs both an "@" and a ".", in any position.
            If sAddress.Contains("@") And sAddress.Contains(".") Then
                If SndDemande(sAddress) Then
                    SBOapp.MessageBox("Demande envoyée.", , "Ok")
                Else
                    SBOapp.MessageBox("Une erreur s'est produite lors de la demande.", , "Ok")
                End If
            Else
                SBOapp.MessageBox("Adresse email incorrecte.", , "Ok")
            End If

        Catch ex As Exception
            SBOapp.MessageBox("Un exception s'est produite lors de la demande : " & ex.Message, , "Ok")
        End Try
    End Sub
    Private Shared Sub bDemo_Click(ByVal pFormUID As String)
        Try
            Dim sAddress As String = CType(SBOforms.Item(pFormUID).Items.Item("tEMailDemo").Specific, SAPbouiCOM.EditText).Value
            If sAddress.Contains("@") And sAddress.Contains(".") Then
                ' Same request as bDemande_Click, but it sends the demo flag, so the query carries
                ' d=Y.
                If SndDemande(sAddress, True) Then
                    SBOapp.MessageBox("Demande envoyée.", , "Ok")
                Else
                    SBOapp.MessageBox("Une erreur s'est produite lors de la demande.", , "Ok")
                End If
            Else
                SBOapp.MessageBox("Adresse email incorrecte.", , "Ok")
            End If

        Catch ex As Exception
            SBOapp.MessageBox("Une exception s'est produite lors de la demande : " & ex.Message, , "Ok")
        End Try
    End Sub

End Class
