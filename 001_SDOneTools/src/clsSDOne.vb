' Runs the configured processing for every company listed in the settings and keeps shared
' per-company caches of DI company and ADO connections. Settings are read from the registry as
' XML, loaded lazily and then reused. The Settings and logger properties trigger that load on
' first access. InitCnx must run for a company before the shared sbocomp and ADOcnSBO fields point
' at it, because it sets them from the caches.
Imports IXVINOR_GeneralServiceSettings
Imports ObsaTix
Imports LorriNo

Public Class clsSDOne
    Public Shared sbocomp As SAPbobsCOM.Company
    Public Shared SBOforms As SAPbouiCOM.Forms
    Public Shared ADOcnSBO As ADODB.Connection
    Public Shared appName As String = "SD-One"
    Public Const RegEntryService As String = "ConfigCon"
    Public Const RegEntrySociété As String = "ConfigSociété"

    Private Shared _Settings As clsGeneralSetting = Nothing
    Private Shared Companies As New Hashtable
    Private Shared ADOCnx As New Hashtable


    Public Shared Function ExecuteAll() As Boolean
        Dim bRes As Boolean
        Try
            LoadSettings()
            ' Clearing the logger makes the logger property build a new one on its next use, so
            ' each run starts with a fresh logger.
            _Logger = Nothing
            bRes = True
            For i As Integer = 0 To Settings.DBCount - 1
                Dim SocieteName As String = Settings.DBItem(i).Name
                Dim CurrentSoc As clsSDOneParamsSociete = clsSDOneParamsSociete.Load(SocieteName)
                If CurrentSoc IsNot Nothing Then
                    ' And does not short-circuit, so every company's Execute still runs after an
                    ' earlier failure, while bRes stays False from then on.
                    bRes = bRes And CurrentSoc.Execute(False, Nothing)
                End If
            Next i
            If Not bRes AndAlso Settings.ErrToMail Then
                Settings.SendErrorMail(_Logger, Nothing)
            End If
            ' Returns True whenever no exception escapes, so per-company failures only lead to the
            ' error mail.
            Return True
        Catch ex As Exception
            logger.AddLog("Exception critique lors du traitement : " & ex.Message & vbNewLine & _
                ex.StackTrace & vbNewLine & "Le service va s'arreter et redémarrera automatiquement", _
                clsGeneralSetting.Logger.En_LogDetail.Normal)
            'Sendmail en cas d'erreur
            If Settings.ErrToMail Then
                ' Errors from sending the mail are swallowed so the method still returns False.
                Try
                    Settings.SendErrorMail(_Logger, Nothing)
                Catch
                End Try
            End If
            Return False
        End Try
    End Function

    Public Shared Sub InitCnx(ByVal pSocieteName As String)
        LoadSettings()
        ' A cached company is reused only while it is still connected. Otherwise a new one is
        ' connected and replaces the old entry.
        If Companies(pSocieteName) Is Nothing OrElse Not CType(Companies(pSocieteName), SAPbobsCOM.Company).Connected Then
            sbocomp = Settings.DBItem(pSocieteName).GetDICompany(Nothing, True)
            If Companies.ContainsKey(pSocieteName) Then Companies.Remove(pSocieteName)
            Companies.Add(pSocieteName, sbocomp)
        Else
            sbocomp = CType(Companies(pSocieteName), SAPbobsCOM.Company)
        End If
        ' The ADO connection is cached once per company name and reused without checking its
        ' state.
        If Not ADOCnx.ContainsKey(pSocieteName) Then
            ADOcnSBO = Settings.DBItem(pSocieteName).GetADOcnx(False)
            ADOCnx.Add(pSocieteName, ADOcnSBO)
        Else
            ADOcnSBO = CType(ADOCnx(pSocieteName), ADODB.Connection)
        End If
        SBOTools.SBOcomp = sbocomp
    End Sub

    Public Shared Property Settings(Optional ByVal forceRefresh As Boolean = False) As clsGeneralSetting
        Get
            LoadSettings(forceRefresh)
            clsGeneralSetting.Key = "YOUR_SETTINGS_KEY"
            Return _Settings
        End Get
        Set(ByVal value As clsGeneralSetting)
            _Settings = value
            clsGeneralSetting.Key = "YOUR_SETTINGS_KEY"
        End Set
    End Property

    Public Shared _Logger As clsGeneralSetting.Logger
    Public Shared ReadOnly Property logger As clsGeneralSetting.Logger
        Get
            clsSDOne.LoadSettings()
            If _Logger Is Nothing Then
                _Logger = Settings.getLogger(appName & ".log", appName)
            End If
            Return _Logger

        End Get
    End Property

    Private Shared Sub LoadSettings(Optional ByVal forceRefresh As Boolean = False)
        ' The registry is read once; forceRefresh rereads it and also disconnects and drops the
        ' cached DI companies.
        If _Settings Is Nothing OrElse forceRefresh Then
            'Chargement depuis le registre
            Dim strXML As String = Objets.GlobalGetSetting(appName, clsSDOne.RegEntryService, "ConnectionSettings", (New clsGeneralSetting).ToXML, Nothing)
            ' Assigning through the property setter stores the parsed settings in _Settings. If
            ' the registry entry is absent, the XML of a new clsGeneralSetting is passed as the
            ' fallback value.
            Settings(False) = clsGeneralSetting.FromXML(strXML)

            ' Only the DI companies are disconnected and cleared here, so the ADO cache keeps its
            ' connections.
            If forceRefresh Then
                For Each oCompany As SAPbobsCOM.Company In Companies.Values
                    oCompany.Disconnect()
                Next
                Companies.Clear()
            End If
        End If
    End Sub
End Class
