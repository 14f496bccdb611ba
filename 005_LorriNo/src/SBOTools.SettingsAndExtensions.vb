' Shared helpers for an SAP Business One add-on. They restore a form's saved position, size and
' maximized state, either on an open form or in its XML before it is created, and load a form on a
' worker thread. They also prune discount-group lines whose target no longer exists, load an
' extension DLL into its own application domain after refreshing its files, and read the current
' user's superuser flag. The rest walk the menu tree, keep the SQL login where SQLSaveMode says,
' and rewrite an IF(...) expression into CASE WHEN. Form settings are keyed by form type, or by a
' forced key, with ".X", ".Y", ".W" and ".H" suffixes. Many members read the shared SBOapp and
' SBOcomp objects.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Xml
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO
Imports System.Threading
Imports ADODB
Imports System.Data.SqlClient
Imports ObsaTix


Partial Public Class SBOTools

    ''' <summary>
    ''' Chooses where SQLLogin reads and writes. Any value other than Global_Registre,
    ''' Local_Registre and Database takes the getter's fallback path, and Auto is grouped with
    ''' Database in the setter.
    ''' </summary>
    Public Shared SQLSaveMode As enSQLSaveMode

#Region "SAP_UI_Custom"

    '''--------------------------------------------------------------------------------------------------
    ''' <summary>Charger les configurations enregistrées sur un formulaire SBO (Taille + Position)</summary>
    ''' <param name="pAppName">Nom du module</param>
    ''' <param name="pFormUID">UID du formulaire à charger</param>
    ''' <param name="pCenterByDefault">Centrage du formulaire par défaut</param>
    ''' <param name="pLoadFromGlobal">Lire les valeurs dans le registre global</param>
    ''' <param name="pForceKeyName">Variante ajoutée au nom du formulaire dans le registre</param>
    '''--------------------------------------------------------------------------------------------------
    Public Shared Sub FormLoadSettings(ByVal pAppName As String, ByVal pFormUID As String, Optional ByVal pCenterByDefault As Boolean = True, Optional ByVal pLoadFromGlobal As Boolean = False, Optional ByVal pForceKeyName As String = "")

        ' The desktop size is read only to compute the centred default position below.
        Dim lDesktopW As Integer = SBOapp.Desktop.Width
        Dim lDesktopH As Integer = SBOapp.Desktop.Height
        Dim lForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
        Dim FormType As String = lForm.TypeEx
        ' The forced key replaces the form type in every setting name. For example, with
        ' pForceKeyName "" and TypeEx "FT", the position is read from "FT.X" and "FT.Y", and the
        ' state from "FormsStates\FT".
        Dim KeyName As String = IIf(pForceKeyName = "", FormType, pForceKeyName)

        Dim lFormW As Int32 = lForm.Width
        Dim lFormH As Int32 = lForm.Height

        'Remplir les variables de position et taille avec les valeurs par défaut
        Dim lDefX As Int32 = (lDesktopW - lFormW) / 2
        ' Worked example: a 1600x900 desktop and an 800x500 form give lDefX 400 and lDefY 200. The
        ' "/" yields a Double that is rounded on conversion to Int32, so (1601-800)/2 = 400.5
        ' becomes 400 by banker's rounding. A form larger than the desktop gets a negative
        ' default.
        Dim lDefY As Int32 = (lDesktopH - lFormH) / 2


        ' These are never assigned and stay 0, so with pCenterByDefault False a form with no saved
        ' position goes to the desktop's top-left corner.
        Dim Pos_X, Pos_Y As Integer


        ' A saved fs_Maximized maximizes the form. Any other saved state, or none, leads to the
        ' branch that applies the saved position and size (the defaults when none is saved). The
        ' local branch below follows the same rule.
        If pLoadFromGlobal Then

            'Pour accepter les valeurs fixes dans le registre, Of cours!
            If Objets.GlobalGetSetting(pAppName, "FormsStates", KeyName, BoFormStateEnum.fs_Restore) = BoFormStateEnum.fs_Maximized Then
                lForm.State = BoFormStateEnum.fs_Maximized
            Else

                ' The only difference between the two branches is the fallback used when no X/Y
                ' value is saved: the centred default or 0.
                If pCenterByDefault Then
                    lForm.Left = CType(Objets.GlobalGetSetting(pAppName, "FormsSettings", KeyName & ".X", lDefX), Int32)
                    lForm.Top = CType(Objets.GlobalGetSetting(pAppName, "FormsSettings", KeyName & ".Y", lDefY), Int32)
                Else
                    lForm.Left = CType(Objets.GlobalGetSetting(pAppName, "FormsSettings", KeyName & ".X", Pos_X), Int32)
                    lForm.Top = CType(Objets.GlobalGetSetting(pAppName, "FormsSettings", KeyName & ".Y", Pos_Y), Int32)
                End If

                ' Saved width and height are applied only to forms whose border style is
                ' fbs_Fixed, and they go through Resize rather than being set directly.
                If lForm.BorderStyle = BoFormBorderStyle.fbs_Fixed Then
                    SBOTools.UI.Forms.Resize(lForm, CType(Objets.GlobalGetSetting(pAppName, "FormsSettings", KeyName & ".W", lFormW), Int32), CType(Objets.GlobalGetSetting(pAppName, "FormsSettings", KeyName & ".H", lFormH), Int32))
                End If
            End If
        Else


            ' Same rules as the global branch, but reading the local store, so a value saved
            ' globally is ignored here.
            If Objets.LocalGetSetting(pAppName, "FormsStates", KeyName, BoFormStateEnum.fs_Restore) = BoFormStateEnum.fs_Maximized Then
                lForm.State = BoFormStateEnum.fs_Maximized
            Else


                If pCenterByDefault Then
                    lForm.Left = CType(Objets.LocalGetSetting(pAppName, "FormsSettings", KeyName & ".X", lDefX), Int32)
                    lForm.Top = CType(Objets.LocalGetSetting(pAppName, "FormsSettings", KeyName & ".Y", lDefY), Int32)
                Else
                    lForm.Left = CType(Objets.LocalGetSetting(pAppName, "FormsSettings", KeyName & ".X", Pos_X), Int32)
                    lForm.Top = CType(Objets.LocalGetSetting(pAppName, "FormsSettings", KeyName & ".Y", Pos_Y), Int32)
                End If


                If lForm.BorderStyle = BoFormBorderStyle.fbs_Fixed Then
                    SBOTools.UI.Forms.Resize(lForm, CType(Objets.LocalGetSetting(pAppName, "FormsSettings", KeyName & ".W", lFormW), Int32), CType(Objets.LocalGetSetting(pAppName, "FormsSettings", KeyName & ".H", lFormH), Int32))
                End If
            End If
        End If

        ' Runs on every path, including the one that only maximizes the form.
        SBOTools.UI.Forms.CorrigeFormSize(lForm)
    End Sub


    ''' <summary>
    ''' Applies the saved position and size to the form XML before the form is created. It edits the
    ''' attributes of /Application/forms/action/form in place. Unlike FormLoadSettings, it reads no
    ''' saved maximized state and does not call CorrigeFormSize.
    ''' </summary>
    Public Shared Sub FormXMLLoadSettings(ByVal pAppName As String, ByRef pFormXML As XmlDocument, Optional ByVal pCenterByDefault As Boolean = True, Optional ByVal pLoadFromGlobal As Boolean = False, Optional ByVal pForceKeyName As String = "")

        Dim lDesktopW As Integer = SBOapp.Desktop.Width
        Dim lDesktopH As Integer = SBOapp.Desktop.Height

        ' SelectSingleNode returns Nothing when the FormType attribute is absent, so .Value then
        ' throws a NullReferenceException; the XML must carry that attribute.
        Dim FormType As String = pFormXML.SelectSingleNode("/Application/forms/action/form/@FormType").Value
        Dim KeyName As String = IIf(pForceKeyName = "", FormType, pForceKeyName)
        Dim FormSizeType As String = ""

        ' Without a width attribute, the form's size is taken from client_width/client_height. The
        ' setting names then change too, e.g. "FT.client_W" instead of "FT.W", so they do not
        ' share values with FormLoadSettings.
        If pFormXML.SelectSingleNode("/Application/forms/action/form/@width") Is Nothing Then
            FormSizeType = "client_"
        End If

        ' The attribute text is converted implicitly to Int32; non-numeric text makes this throw.
        Dim lFormW As Int32 = pFormXML.SelectSingleNode("/Application/forms/action/form/@" & FormSizeType & "width").Value
        Dim lFormH As Int32 = pFormXML.SelectSingleNode("/Application/forms/action/form/@" & FormSizeType & "height").Value

        'Remplir les variables de position et taille avec les valeurs par défaut
        Dim lDefX As Int32 = (lDesktopW - lFormW) / 2
        Dim lDefY As Int32 = (lDesktopH - lFormH) / 2


        Dim Pos_X, Pos_Y As Integer


        If pLoadFromGlobal Then


            If pCenterByDefault Then
                ' The stored value, or the default, is written as attribute text, and the left and
                ' top attributes must already exist in the XML.
                pFormXML.SelectSingleNode("/Application/forms/action/form/@left").Value = Objets.GlobalGetSetting(pAppName, "FormsSettings", KeyName & ".X", lDefX)
                pFormXML.SelectSingleNode("/Application/forms/action/form/@top").Value = Objets.GlobalGetSetting(pAppName, "FormsSettings", KeyName & ".Y", lDefY)
            Else
                pFormXML.SelectSingleNode("/Application/forms/action/form/@left").Value = Objets.GlobalGetSetting(pAppName, "FormsSettings", KeyName & ".X", Pos_X)
                pFormXML.SelectSingleNode("/Application/forms/action/form/@top").Value = Objets.GlobalGetSetting(pAppName, "FormsSettings", KeyName & ".Y", Pos_Y)
            End If

            ' BorderStyle is stored as numeric text in the XML, so it is converted with CDbl
            ' before it is compared with the enum value.
            If CDbl(pFormXML.SelectSingleNode("/Application/forms/action/form/@BorderStyle").Value) = BoFormBorderStyle.fbs_Fixed Then
                pFormXML.SelectSingleNode("/Application/forms/action/form/@" & FormSizeType & "width").Value = Objets.GlobalGetSetting(pAppName, "FormsSettings", KeyName & "." & FormSizeType & "W", lFormW)
                pFormXML.SelectSingleNode("/Application/forms/action/form/@" & FormSizeType & "height").Value = Objets.GlobalGetSetting(pAppName, "FormsSettings", KeyName & "." & FormSizeType & "H", lFormH)
            End If

        Else

            If pCenterByDefault Then
                pFormXML.SelectSingleNode("/Application/forms/action/form/@left").Value = Objets.LocalGetSetting(pAppName, "FormsSettings", KeyName & ".X", lDefX)
                pFormXML.SelectSingleNode("/Application/forms/action/form/@top").Value = Objets.LocalGetSetting(pAppName, "FormsSettings", KeyName & ".Y", lDefY)
            Else
                pFormXML.SelectSingleNode("/Application/forms/action/form/@left").Value = Objets.LocalGetSetting(pAppName, "FormsSettings", KeyName & ".X", Pos_X)
                pFormXML.SelectSingleNode("/Application/forms/action/form/@top").Value = Objets.LocalGetSetting(pAppName, "FormsSettings", KeyName & ".Y", Pos_Y)
            End If

            If CDbl(pFormXML.SelectSingleNode("/Application/forms/action/form/@BorderStyle").Value) = BoFormBorderStyle.fbs_Fixed Then
                pFormXML.SelectSingleNode("/Application/forms/action/form/@" & FormSizeType & "width").Value = Objets.LocalGetSetting(pAppName, "FormsSettings", KeyName & "." & FormSizeType & "W", lFormW)
                pFormXML.SelectSingleNode("/Application/forms/action/form/@" & FormSizeType & "height").Value = Objets.LocalGetSetting(pAppName, "FormsSettings", KeyName & "." & FormSizeType & "H", lFormH)
            End If

        End If

    End Sub


    ''' <summary>
    ''' Writes "1" or "0" into the form's visible attribute, which must already be present in the
    ''' XML.
    ''' </summary>
    Public Shared Sub FormXMLSetVisible(ByRef pFormXML As XmlDocument, ByVal Visible As Boolean)

        If Visible Then
            pFormXML.SelectSingleNode("/Application/forms/action/form/@visible").Value = "1"
        Else
            pFormXML.SelectSingleNode("/Application/forms/action/form/@visible").Value = "0"
        End If

    End Sub

    ''' <summary>
    ''' Runs FormLoader.Load on a separate thread and polls it every 200 ms, up to 50 times (about
    ''' 10 seconds). Whatever oLoader.Form holds then is returned, so it can be Nothing if loading
    ''' has not finished.
    ''' </summary>
    Public Shared Function LoadFormWithSettings(ByVal pAppName As String, ByRef pFormXML As XmlDocument, Optional ByVal pForceKeyName As String = "") As SAPbouiCOM.Form
        Dim oLoader As New SBOTools.FormLoader
        Dim TimeOut As Integer = 50
        oLoader.AppName = pAppName
        oLoader.ForceKeyName = pForceKeyName
        oLoader.XML = pFormXML
        Dim oThread As New Thread(AddressOf oLoader.Load)
        oThread.Start()

        ' The wait ends early as soon as the thread is no longer alive.
        While oThread.IsAlive AndAlso TimeOut > 0
            Thread.Sleep(200)
            TimeOut -= 1
        End While
        Return oLoader.Form
    End Function


    ''' <summary>
    ''' Removes each discount-group line of the partner whose item group, item property or
    ''' manufacturer no longer exists. It also clears a default bank code of "-1". The changes stay
    ''' on the oBP object passed in; nothing here saves the partner.
    ''' </summary>
    Public Shared Sub CleanBP(ByRef oBP As SAPbobsCOM.BusinessPartners)
        Dim i As Integer
        Dim oRs As SAPbobsCOM.Recordset

        oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim Query As String = ""

        '----------------------------------------------------------------------------------------------
        'Si il y a des remises spécifiées pour des catégories, classe ou listes de prix supprimées:
        '----------------------------------------------------------------------------------------------
        For i = oBP.DiscountGroups.Count - 1 To 0 Step -1
            ' The loop runs from the last line down, so Delete on the current line never shifts a
            ' line not yet visited.
            oBP.DiscountGroups.SetCurrentLine(i)
            Select Case oBP.DiscountGroups.BaseObjectType
                Case DiscountGroupBaseObjectEnum.dgboItemGroups
                    ' ObjectEntry is concatenated as a number; an empty result set means the
                    ' referenced record is gone.
                    Query = "SELECT 1 FROM ""OITB"" WHERE ""ItmsGrpCod""=" & oBP.DiscountGroups.ObjectEntry.ToString
                Case DiscountGroupBaseObjectEnum.dgboItemProperties
                    Query = "SELECT 1 FROM ""OITG"" WHERE ""ItmsTypCod""=" & oBP.DiscountGroups.ObjectEntry.ToString
                Case DiscountGroupBaseObjectEnum.dgboManufacturer
                    Query = "SELECT 1 FROM ""OMRC"" WHERE ""FirmCode""=" & oBP.DiscountGroups.ObjectEntry.ToString
                Case Else
                    ' Other base types use a query on OADM with no filter, so their lines are
                    ' deleted only when that table returns no rows.
                    Query = "SELECT 1 FROM ""OADM"""
            End Select

            oRs.DoQuery(Query)
            If oRs.EoF Then oBP.DiscountGroups.Delete()

        Next

        ' A bank code of "-1" is replaced with Nothing.
        If oBP.DefaultBankCode.Trim = "-1" Then
            oBP.DefaultBankCode = Nothing
        End If

        ObsaTix.Objets.ReleaseComObject(oRs)

    End Sub


    '''--------------------------------------------------------------------------------------------------
    ''' <summary> Charge une instance d'un objet déclaré dans une bibliothèque dynamique (DLL). Demande la mise à jour des fichiers de la DLL depuis le serveur. Puis exécute INIT sur l'instance de la classe</summary>
    ''' <param name="pExtName">Nom du module (sans .DLL)</param>
    ''' <param name="pInstanceName">Nom du Type à instancier (sans Namespace)</param>
    ''' <returns>Instance initialisée de la classe de l'extension</returns>
    '''--------------------------------------------------------------------------------------------------
    Public Overloads Shared Function LoadExtension(ByVal pExtName As String, ByVal pInstanceName As String, Optional ByVal pAppName As String = Nothing, Optional ByVal pDefaultDirectory As String = Nothing) As clsExtensionBase
        ' Constant folder names used under the roaming application-data folder.
        Const NAME_LOCALAPPDATA_FOLDER As String = "ZalteRen"
        Const NAME_SHAREDDATA_FOLDER As String = "Shared"

        '------------------------------------------------------------------
        'Adaptation des variables au disque local
        '------------------------------------------------------------------
        Dim BaseLocalPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        ' With no pAppName, the running product's name is used, both for the folder path and for
        ' the extension's AppName.
        Dim AppName As String = IIf(pAppName Is Nothing, My.Application.Info.ProductName, pAppName)
        Dim DefaultDirectory As String = pDefaultDirectory
        If DefaultDirectory Is Nothing Then DefaultDirectory = My.Application.Info.DirectoryPath
        ' Under the roaming AppData folder, ZalteRen\Shared\<ext> receives the refreshed copy, and
        ' ZalteRen\<app>\<ext> is the per-application copy the DLL is loaded from. Names used as
        ' folder names pass through CleanNomChamp.
        Dim ParentLocalHubDirectory As String = BaseLocalPath & "\" & NAME_LOCALAPPDATA_FOLDER
        Dim LocalHubDirectory As String = ParentLocalHubDirectory & "\" & NAME_SHAREDDATA_FOLDER
        Dim LocalExtensionDirectory As String = LocalHubDirectory & "\" & ObsaTix.Objets.CleanNomChamp(pExtName)
        Dim LocalProcessPathDirectory As String = ParentLocalHubDirectory & "\" & ObsaTix.Objets.CleanNomChamp(AppName) & "\" & ObsaTix.Objets.CleanNomChamp(pExtName)

        ' Each level is checked and created in turn, so the refresh calls below always find both
        ' target folders.
        If Not Directory.Exists(ParentLocalHubDirectory) Then Directory.CreateDirectory(ParentLocalHubDirectory)
        If Not Directory.Exists(LocalHubDirectory) Then Directory.CreateDirectory(LocalHubDirectory)
        If Not Directory.Exists(LocalExtensionDirectory) Then Directory.CreateDirectory(LocalExtensionDirectory)
        If Not Directory.Exists(LocalProcessPathDirectory) Then Directory.CreateDirectory(LocalProcessPathDirectory)

        '------------------------------------------------------------------
        'Récupération des informations sur les fichiers à mettre à jour
        '------------------------------------------------------------------
        Dim FilesCollection As New Collection
        Dim XmlDoc As New Xml.XmlDocument
        ' <ext>.ver.xml in DefaultDirectory supplies the version (//Extension/Version) and the
        ' dependency list (//Extension/FilesDependencies); a missing file or node throws here.
        XmlDoc.Load(DefaultDirectory & "\" & pExtName & ".ver.xml")
        Dim DirVersion As String = XmlDoc.SelectSingleNode("//Extension/Version").InnerText

        ' The Collection is keyed by the entry text, so a dependency listed twice is added once.
        For Each xNode As Xml.XmlNode In XmlDoc.SelectSingleNode("//Extension/FilesDependencies").ChildNodes
            If Not FilesCollection.Contains(xNode.InnerText) Then
                FilesCollection.Add(xNode.InnerText, xNode.InnerText)
            End If
        Next

        ' Every file in DefaultDirectory whose name starts with pExtName is added by full path,
        ' except the .ver.xml file. For example, pExtName "Sales" takes Sales.dll and Sales.pdb,
        ' and also SalesReports.dll.
        For Each File As String In Directory.GetFiles(DefaultDirectory, pExtName & "*.*")
            Dim FileName As String = File.Substring(File.LastIndexOf("\") + 1)
            If Not FileName.EndsWith(".ver.xml") Then
                If Not FilesCollection.Contains(File) Then FilesCollection.Add(File, File)
            End If
        Next

        '------------------------------------------------------------------
        'Mise à jour des fichiers de l'extension
        '------------------------------------------------------------------
        VersionFilesLib.UpdateSharedDirectory(LocalExtensionDirectory, FilesCollection, DirVersion, Nothing, pExtName & ".ver.xml", True)
        ' The per-application folder is refreshed after the shared extension folder, with that
        ' shared folder as its source, so the order of these two calls matters.
        VersionFilesLib.UpdateLocalDirectory(LocalExtensionDirectory, LocalProcessPathDirectory, Nothing)

        '------------------------------------------------------------------
        'Chargement de l'instance de la classe de l'extension
        '------------------------------------------------------------------
        Dim oClsExtension As clsExtensionBase = Nothing
        ' The new domain is named after the extension, with its ApplicationBase at the
        ' per-application folder.
        Dim dom As AppDomainSetup = New AppDomainSetup
        dom.ApplicationBase = LocalProcessPathDirectory
        Dim profiledom As AppDomain = System.AppDomain.CreateDomain(pExtName, AppDomain.CurrentDomain.Evidence, dom)
        ' The type is created by the name "<ext>.<instance>", so the class must sit in a namespace
        ' equal to the DLL name. The object from the other domain is unwrapped and then used as
        ' clsExtensionBase.
        oClsExtension = profiledom.CreateInstanceFromAndUnwrap(LocalProcessPathDirectory & "\" & pExtName & ".dll", pExtName & "." & pInstanceName)
        ' AppName and DefaultDirectory are set before init, so they are already available when
        ' init runs.
        oClsExtension.AppName = AppName
        oClsExtension.DefaultDirectory = DefaultDirectory
        ' The handlers the extension attaches to SBOapp bind in this domain, which takes the DLL from
        ' the per-application folder, loaded from its bytes so that its references stay this domain's.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(sender, args) If(New Reflection.AssemblyName(args.Name).Name = pExtName, Reflection.Assembly.Load(File.ReadAllBytes(LocalProcessPathDirectory & "\" & pExtName & ".dll")), Nothing)
        ' init receives the UI application and the company connection as the last step, and the
        ' extension is then returned to the caller.
        oClsExtension.init(SBOapp, SBOcomp)

        Return oClsExtension

    End Function

    ''' <summary>
    ''' Returns True only when the OUSR row for the current user has SUPERUSER "Y". No row, any
    ''' other value, or any exception gives False.
    ''' </summary>
    Public Shared Function IsSuperUser() As Boolean
        Try
            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The user name goes through StrClean before it is embedded in the quoted literal.
            oRs.DoQuery("SELECT ""SUPERUSER""  from ""OUSR"" where ""USER_CODE""='" & Objets.StrClean(SBOcomp.UserName) & "'")
            IsSuperUser = If(oRs.EoF OrElse oRs.Fields.Item(0).Value.ToString <> "Y", False, True)
            ObsaTix.Objets.ReleaseComObject(oRs)
        Catch ex As Exception
            IsSuperUser = False
        End Try
    End Function

    ''' <summary>
    ''' Walks every top-level menu and its submenus. An exception on one root is swallowed, so the
    ''' walk goes on with the next one.
    ''' </summary>
    Public Shared Sub ShowMenus()

        For i As Integer = 0 To SBOapp.Menus.Count - 1
            Try
                SBOTools.ShowMenuItem(SBOapp.Menus.Item(i).UID)
            Catch ex As Exception

            End Try

        Next

    End Sub

    ''' <summary>
    ''' Starts as Nothing; the first "&amp;=" turns it into "  ". At a depth of three it holds six
    ''' spaces.
    ''' </summary>
    Private Shared menuIndent As String

    ''' <summary>
    ''' Walks the menu tree depth first from pUID. menuIndent grows by two spaces on entry, and the same two
    ''' are removed on exit. The Try lets the removal run even when a submenu fails, so menuIndent returns
    ''' to its length before the call.
    ''' </summary>
    Public Shared Sub ShowMenuItem(ByVal pUID As String)

        menuIndent &= "  "
        Try
            ' Item(pUID) is looked up again for each access. An exception anywhere in this block
            ' stops the walk of this branch but still lets the indent be trimmed.
            If SBOapp.Menus.Item(pUID).SubMenus IsNot Nothing Then
                For i As Integer = 0 To SBOapp.Menus.Item(pUID).SubMenus.Count - 1
                    ShowMenuItem(SBOapp.Menus.Item(pUID).SubMenus.Item(i).UID)
                Next
            End If
        Catch ex As Exception

        End Try

        menuIndent = menuIndent.Substring(0, menuIndent.Length - "  ".Length)

    End Sub


    ''' <summary>
    ''' GetADOcnx is called only to test the SQL connection details; any exception it raises is
    ''' shown to the user as a warning instead of being rethrown.
    ''' </summary>
    Public Shared Sub CheckSQLInfo()
        Try
            'This raise an error if its not possible
            GetADOcnx()
        Catch ex As Exception
            MsgBox("Attention, informations de connexions SQL ne sont pas valides : " & ex.Message, MsgBoxStyle.Exclamation, My.Application.Info.ProductName)
        End Try
    End Sub

    Public Shared Property SQLLogin() As String
        Get
            Select Case SQLSaveMode
                Case enSQLSaveMode.Global_Registre
                    Return Objets.GlobalGetSetting(My.Application.Info.ProductName, "AuthSQL", "User")
                Case enSQLSaveMode.Local_Registre
                    Return Objets.LocalGetSetting(My.Application.Info.ProductName, "AuthSQL", "User")
                Case enSQLSaveMode.Database
                    Return GetSelect("SELECT ""U_SQLLogin"" FROM ""@IXVINOR_SBOTSQL""")

                ' The fallback tries the local registry, then the global one. Only when both are
                ' empty and the company is connected does it make sure the table exists and read
                ' the login from it.
                Case Else
                    'Backward compatibility
                    Dim sLogin As String = Objets.LocalGetSetting(My.Application.Info.ProductName, "AuthSQL", "User")
                    If sLogin = "" Then
                        sLogin = Objets.GlobalGetSetting(My.Application.Info.ProductName, "AuthSQL", "User")
                    End If

                    If sLogin = "" AndAlso SBOcomp IsNot Nothing AndAlso SBOcomp.Connected Then
                        If Not InitIXVINOR_SBOTSQL() Then
                            ' Here a failure to create the table is thrown, while the setter only
                            ' shows a message and goes on.
                            Throw New Exception("Echec de la création de la table IXVINOR_SBOTSQL : " & SBOcomp.GetLastErrorDescription)
                        End If

                        sLogin = GetSelect("SELECT ""U_SQLLogin"" FROM ""@IXVINOR_SBOTSQL""")
                    End If
                    Return sLogin
            End Select
        End Get
        Set(val As String)
            Select Case SQLSaveMode
                Case enSQLSaveMode.Global_Registre
                    Objets.GlobalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "User", val)

                Case enSQLSaveMode.Local_Registre
                    Objets.LocalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "User", val)

                ' With no connected company, Auto and Database fall back to the global registry.
                Case enSQLSaveMode.Auto, enSQLSaveMode.Database
                    If SBOcomp IsNot Nothing AndAlso SBOcomp.Connected Then
                        If Not InitIXVINOR_SBOTSQL() Then
                            MsgBox("Echec de la création de la table IXVINOR_SBOTSQL : " & SBOcomp.GetLastErrorDescription, MsgBoxStyle.Exclamation)
                        End If


                        ' The table holds one row with Code and Name set to '1'. It is inserted
                        ' when the table is empty, otherwise every row's U_SQLLogin is updated.
                        ' The value goes through StrClean before it is embedded in the SQL.
                        If GetSelect("SELECT COUNT(*) FROM ""@IXVINOR_SBOTSQL""") < 1 Then 'Le nom code est calculé par le module, 
                            'd'une certaine manière cela bloque le formulaire de déclaration natif , mais bon ca évite les bugs!
                            SQLExec("INSERT INTO ""@IXVINOR_SBOTSQL"" (""Code"", ""Name"", ""U_SQLLogin"") VALUES ('1','1','" & Objets.StrClean(val) & "')")
                        Else
                            SQLExec("UPDATE ""@IXVINOR_SBOTSQL"" SET ""U_SQLLogin""='" & Objets.StrClean(val) & "'")
                        End If

                    Else
                        Objets.GlobalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "User", val)
                    End If
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Rewrites the first case-sensitive "IF(cond, 'a', 'b')" into "(CASE WHEN cond THEN 'a' ELSE
    ''' 'b' END)". lStep tracks the part being read: 1 for the condition, 2 for the true value, 3
    ''' for the false value, 0 once finished. Trace: SELECT IF("Z_VraiPV", 'intro', 'pas intro')
    ''' FROM T gives the condition Z_VraiPV, because double quotes are dropped. The result is SELECT
    ''' (CASE WHEN Z_VraiPV THEN 'intro' ELSE 'pas intro' END) FROM T.
    ''' </summary>
    Public Shared Function SQLDecode(pSQL As String) As String
        'IF(""Z_VraiPV"", 'intro', 'pas intro')
        Dim lStart As Integer = pSQL.IndexOf("IF(")
        Dim lEnd As Integer
        Dim lString As String
        Dim lCondition As String
        Dim lReturnOK As String
        Dim lReturnNOK As String
        Dim lStep As Integer
        If lStart >= 0 Then
            Dim lInValue As Boolean = False
            lStep = 1
            lEnd = lStart + 3
            lCondition = "" : lReturnOK = "" : lReturnNOK = ""
            ' The scan stops at the closing parenthesis of the third part or at the end of the
            ' text. If the text ends first, lStep is not 0 and pSQL is returned unchanged.
            Do Until lStep = 0 OrElse lEnd >= pSQL.Length
                lString = pSQL.Substring(lEnd, 1)

                ' Inside a quoted value, two quotes in a row are copied as "''" and the second one
                ' is skipped, so an escaped quote does not end the value.
                If lInValue AndAlso lString = "'" AndAlso lEnd + 1 < pSQL.Length AndAlso pSQL.Substring(lEnd + 1, 1) = "'" Then
                    'a doubled quote stays in the value
                    lString = "''"
                    lEnd = lEnd + 1
                ElseIf lString = "'" Then
                    lInValue = Not lInValue
                    lString = ""
                ElseIf Not lInValue Then
                    ' Outside quotes, commas move to the next part and spaces are kept only in the
                    ' condition. A ")" met before the third part is appended to the condition
                    ' rather than ending the scan.
                    Select Case lString
                        Case """"
                            'passing the condition start char
                        Case ","
                            'Condition, then first value separation
                            lStep = lStep + 1
                        Case ")"
                            'End of second value is reached
                            If lStep = 3 Then lStep = 0 : Exit Do
                            lCondition &= lString
                        Case Else
                            If lStep = 1 Then lCondition &= lString
                    End Select
                    lString = ""
                End If
                If lStep = 2 Then lReturnOK &= lString
                If lStep = 3 Then lReturnNOK &= lString
                lEnd = lEnd + 1
            Loop

            If lStep = 0 Then
                ' lEnd points at the closing ")", so lEnd - lStart + 1 characters remove the whole
                ' IF(...) before the CASE expression is inserted at the same place.
                pSQL = pSQL.Remove(lStart, lEnd - lStart + 1).Insert(lStart, "(CASE WHEN " & lCondition.Trim & " THEN '" & lReturnOK & "' ELSE '" & lReturnNOK & "' END)")
            End If

        End If

        Return pSQL
    End Function

#End Region


End Class
