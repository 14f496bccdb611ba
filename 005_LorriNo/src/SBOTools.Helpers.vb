Imports System.IO
Imports ObsaTix.Objets

Partial Public Class SBOTools

    ''' <summary>
    ''' Niveaux de log passés à AddLog (journalisé si niveau &lt;= LogLevel)
    ''' </summary>
    Public Enum BoMessageTypes
        mt_Error = 0
        mt_Warning = 1
        mt_Debug = 5
    End Enum

    Public Enum enumSBOLogType
        sbolDEBUG = 5
        sbolVERBOSE = 6
    End Enum

    ''' <summary>
    ''' Formulaire B1 actif, ou Nothing s'il n'y en a pas
    ''' </summary>
    Public Shared ReadOnly Property SboActiveForm As SAPbouiCOM.Form
        Get
            Try
                Return SBOapp.Forms.ActiveForm
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Crée si besoin la table IXVINOR_SBOTSQL (login et mot de passe SQL crypté)
    ''' </summary>
    Public Shared Function InitIXVINOR_SBOTSQL() As Boolean
        Return InitAlphaUserTable("IXVINOR_SBOTSQL", "Connexion SQL SBOTools", "SQLLogin", "SQLPass")
    End Function

    ''' <summary>
    ''' Crée si besoin une table utilisateur sans objet et ses champs alphanumériques
    ''' </summary>
    Private Shared Function InitAlphaUserTable(pTableName As String, pDescription As String, ParamArray pFields() As String) As Boolean
        Dim ret As Integer
        Dim oUserTablesMD As SAPbobsCOM.UserTablesMD
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

        If UDTExists(pTableName) Then Return True

        oUserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        oUserTablesMD.TableName = pTableName
        oUserTablesMD.TableDescription = pDescription
        oUserTablesMD.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
        ret = oUserTablesMD.Add()
        ObsaTix.Objets.ReleaseComObject(oUserTablesMD)
        If ret <> 0 Then Return False

        For Each sName As String In pFields
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = pTableName
            oUserFieldsMD.Name = sName
            oUserFieldsMD.Description = sName
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 254
            ret = oUserFieldsMD.Add()
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            If ret <> 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Le filtre de pEventType dans pFilters, ajouté s'il n'y est pas
    ''' </summary>
    Public Shared Function GetEventFilter(ByVal pFilters As SAPbouiCOM.EventFilters, ByVal pEventType As SAPbouiCOM.BoEventTypes) As SAPbouiCOM.EventFilter
        For i As Integer = 0 To pFilters.Count - 1
            If pFilters.Item(i).EventType = pEventType Then Return pFilters.Item(i)
        Next
        Return pFilters.Add(pEventType)
    End Function

    ''' <summary>
    ''' Choix dans une liste (CFL) : la valeur de la colonne ChooseFromListAlias de la première ligne choisie
    ''' est reportée dans l'élément (sa source de données utilisateur s'il y en a une) ou dans la cellule
    ''' </summary>
    Public Shared Sub ManageCFLEvent(ByVal pVal As SAPbouiCOM.ItemEvent)
        Dim oEvt As Object = pVal
        Dim oDT As SAPbouiCOM.DataTable = oEvt.SelectedObjects
        If oDT Is Nothing Then Return

        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pVal.FormUID)
        Dim oCtl As Object = oForm.Items.Item(pVal.ItemUID).Specific
        If pVal.ColUID <> "" Then oCtl = oCtl.Columns.Item(pVal.ColUID)
        Dim sVal As String = GetStr(oDT.GetValue(oCtl.ChooseFromListAlias, 0), False)

        If pVal.ColUID <> "" Then
            oCtl.Cells.Item(pVal.Row).Specific.Value = sVal
        ElseIf oCtl.DataBind.DataBound AndAlso oCtl.DataBind.TableName = "" Then
            oForm.DataSources.UserDataSources.Item(oCtl.DataBind.Alias).ValueEx = sVal
        Else
            oCtl.Value = sVal
        End If
    End Sub

    ''' <summary>
    ''' Description du poste, de l'application et de la société connectée (pour les logs)
    ''' </summary>
    Public Shared Function GetSystemInfos() As String
        Dim s As String = "OS=" & Environment.OSVersion.ToString & ", CLR=" & Environment.Version.ToString & _
            ", Poste=" & Environment.MachineName & ", Utilisateur=" & Environment.UserName & _
            ", Application=" & My.Application.Info.ProductName & " " & My.Application.Info.Version.ToString & _
            ", LorriNo=" & GetType(SBOTools).Assembly.GetName.Version.ToString
        If SBOcomp IsNot Nothing Then s &= ", Serveur=" & SBOcomp.Server & ", Société=" & SBOcomp.CompanyDB & ", Version B1=" & SBOcomp.Version.ToString & ", Login=" & SBOcomp.UserName
        Return s
    End Function

    ''' <summary>
    ''' Remplace pDest par une copie de pSource (Nothing si pSource est Nothing). Les éléments sont les
    ''' sauvegardes de liens, reprises sous leur clé (ContractID ou InsID).
    ''' </summary>
    Public Shared Sub CopyCol(ByVal pSource As Collection, ByRef pDest As Collection)
        If pSource Is Nothing Then
            pDest = Nothing
            Return
        End If
        pDest = New Collection
        For Each o As Object In pSource
            pDest.Add(o, CStr(If(TypeOf o Is structBackupLinkServiceContract, o.ContractID, o.InsID)))
        Next
    End Sub

    ''' <summary>
    ''' Extrait la ressource incorporée pName de LorriNo dans le dossier temporaire et rend le chemin du fichier
    ''' </summary>
    Public Shared Function GetEmbeddedFile(ByVal pName As String) As String
        Dim sPath As String = Path.Combine(Path.GetTempPath, pName)
        Using s As Stream = GetType(SBOTools).Assembly.GetManifestResourceStream(pName), f As FileStream = IO.File.Create(sPath)
            s.CopyTo(f)
        End Using
        Return sPath
    End Function

End Class
