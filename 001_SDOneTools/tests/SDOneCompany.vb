Imports IXVINOR_GeneralServiceSettings
Imports FlowParams = SD_One_Tools.clsSDOneParamsSociete.clsSDOneAutoCreateParams

' Tests share clsSDOne's and SBOTools' shared state: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A new company file with the job file tables, in a new folder named by the service settings
''' that the test writes to the registry (Mono's, kept in a temp folder by MONO_REGISTRY_PATH),
''' connected by clsSDOne.InitCnx. Its service (OUDP 1) numbers job files "Inf" + 24001, 24002...
''' </summary>
Public Module SDOneCompany
    Public Dir As String
    ''' <summary>A flow's query: a job file for each quotation still without one.</summary>
    Public Const Q As String = "SELECT DocEntry, ObjType, CardCode, Comments AS Libelle, U_TypeDossier AS TypeDossier, " &
        "1 AS Service, 'O' AS Status, DocDate AS DateDebut, 2 AS Responsable, 3 AS Commercial, U_Zone FROM OQUT WHERE U_IXVINOR_Dossier = '' ORDER BY DocEntry"

    Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", NewDir)
    End Sub

    Private Function NewDir() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)).FullName
    End Function

    Public Function NewCompany(pName As String) As clsGeneralSetting
        Dir = NewDir()
        Dim s As New clsGeneralSetting With {.LogFolder = Dir, .LogDetail = 6}
        s.DBs.Add(New DBSetting With {.Name = pName, .Server = Dir, .CompanyDB = pName, .UserName = "manager"})
        WriteSettings(s)
        clsSDOne.InitCnx(pName)
        Dim DossierCols = "Libelle CardCode Contact ContactCode Descriptif Status DateDebut DateFin CodeProjet CodeAdresse Adresse Commercial Responsable Service Retenue DateRetenue TypeDossier FraisInt ActEnCour ActClot AchSto CreateDate CreateUser UpdateDate UpdateUser Zone"
        Exec("CREATE TABLE OUDP (Code INTEGER, Name, U_IXVINOR_Cpt INTEGER, U_IXVINOR_Next)",
             "INSERT INTO OUDP VALUES (1, 'Informatique', 3, '24001')",
             "CREATE TABLE OCRD (CardCode, CardName)",
             "INSERT INTO OCRD VALUES ('C1', 'Client Un')",
             "CREATE TABLE OCPR (CntctCode INTEGER, CardCode, Name)",
             "INSERT INTO OCPR VALUES (5, 'C1', 'Jean')",
             "CREATE TABLE ""@IXVINOR_DOSSIERSTATUS"" (Code)",
             "CREATE TABLE ""@IXVINOR_DOSSIERSTYPE"" (Code)",
             "INSERT INTO ""@IXVINOR_DOSSIERSTYPE"" VALUES ('OP')",
             "CREATE TABLE ""@IXVINOR_DOSSIERZU"" (U_FieldID, U_PosX INTEGER, U_DisplayType, U_IsReadOnly, U_IsDisplayed)",
             "INSERT INTO ""@IXVINOR_DOSSIERZU"" VALUES ('Zone', 1, 'ZU', 'N', 'Y')",
             "INSERT INTO CUFD (TableID, AliasID, TypeID, ""NotNull"") VALUES ('@IXVINOR_DOSSIER', 'Zone', 'A', 'N')",
             "CREATE TABLE ""@IXVINOR_DOSSIER"" (Code, Name, " &
                String.Join(", ", DossierCols.Split.Select(Function(c) """U_" & c & """" & If(c.Contains("Date"), " DATETIME", ""))) & ")",
             "CREATE TABLE OQUT (DocEntry INTEGER, ObjType, CardCode, DocDate DATETIME, CntctCode INTEGER, Comments, U_TypeDossier, U_Zone, U_IXVINOR_Dossier)",
             "CREATE TABLE QUT1 (DocEntry INTEGER, LineNum INTEGER, U_IXVINOR_Dossier)")
        Return s
    End Function

    ''' <summary>Writes the service settings (HKLM\Software\SD-One\ConfigCon) and makes the service reread them.</summary>
    Public Sub WriteSettings(s As clsGeneralSetting)
        ObsaTix.Objets.GlobalSaveSetting(clsSDOne.appName, clsSDOne.RegEntryService, "ConnectionSettings", s.ToXML)
        Dim Reread = clsSDOne.Settings(True)
        clsSDOne._Logger = Nothing
    End Sub

    Public Sub Exec(ParamArray pSql() As String)
        Dim Rs As SAPbobsCOM.Recordset = clsSDOne.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        For Each s As String In pSql
            Rs.DoQuery(s)
        Next
    End Sub

    ''' <summary>A quotation (object 23) of 15/01/2024 with one line, for contact 5.</summary>
    Public Sub Quote(pEntry As Integer, pCardCode As String, pType As String, Optional pDossier As String = "", Optional pContact As Integer = 5)
        Exec($"INSERT INTO OQUT VALUES ({pEntry}, '23', '{pCardCode}', '2024-01-15', {pContact}, 'Devis {pEntry}', '{pType}', 'Z{pEntry}', '{pDossier}')",
             $"INSERT INTO QUT1 VALUES ({pEntry}, 0, '{pDossier}')")
    End Sub

    ''' <summary>A flow that assigns its job files, due now.</summary>
    Public Function Flow(pName As String, pQuery As String, Optional pManual As Boolean = False, Optional pForce As Boolean = False) As FlowParams
        Return New FlowParams With {.Name = pName, .Requete = pQuery, .AffectNewDossier = True, .ManualDossier = pManual, .ForceAffectation = pForce, .Plannif = New ObsaTix.ExecutionProperties}
    End Function

    ''' <summary>The company's flow settings, saved to the registry (HKLM\Software\SD-One\ConfigSociété).</summary>
    Public Function Societe(pName As String, ParamArray pFlows() As FlowParams) As clsSDOneParamsSociete
        Societe = New clsSDOneParamsSociete With {.SocieteName = pName}
        For Each f In pFlows
            Societe.AutoCreateFluxDossier.Add(f)
        Next
        Societe.Save()
    End Function

    Public Function Sel(pSql As String) As String
        Return SBOTools.GetSelect(pSql)
    End Function

    Public Function Log() As String
        Dim f = IO.Path.Combine(Dir, "SD-One.log")
        Return If(IO.File.Exists(f), IO.File.ReadAllText(f), "")
    End Function
End Module
