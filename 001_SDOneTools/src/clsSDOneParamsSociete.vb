Imports SD_One_Tools.clsSDOneParamsSociete
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.IO
Imports IXVINOR_GeneralServiceSettings
Imports ObsaTix
Imports LorriNo

<Serializable()> Public Class clsSDOneParamsSociete
    Implements Runtime.Serialization.ISerializable

    Public SocieteName As String
    Public AutoCreateFluxDossier As New Collection

    Public Shared Function Load(pSocieteName As String) As clsSDOneParamsSociete
        ' GlobalGetSetting is called with "/" as its default, so reading back "/" means no entry
        ' is stored for this society and Nothing is returned instead of a deserialized object.
        ' Otherwise the setting is read a second time and its SOAP text is rebuilt into an
        ' instance.
        If GlobalGetSetting(appName, RegEntrySociété, pSocieteName, "/", Nothing) = "/" Then Return Nothing
        Return FromXML(GlobalGetSetting(appName, RegEntrySociété, pSocieteName, "/", Nothing))
    End Function
    ''' <summary>
    ''' Persists the whole object, flows and their schedules included, as SOAP text under the
    ''' society's name. Load reads the same key back.
    ''' </summary>
    Public Sub Save()
        GlobalSaveSetting(appName, RegEntrySociété, SocieteName, ToXML, Nothing)
    End Sub
    ''' <summary>
    ''' Filled by Execute. It is emptied on every run that gets past the flow loop, then rebuilt
    ''' only when at least one flow failed.
    ''' </summary>
    Public LastErrorString As String
    ''' <summary>
    ''' Runs the society's flows and returns True only if every flow that ran succeeded. Manual mode
    ''' runs flows until the first failure. Automatic mode runs every flow whose schedule is
    ''' executable and stamps its last execution. pFluxName restricts either mode to the flow with
    ''' that exact name. Any exception is rethrown wrapped with the society name.
    ''' </summary>
    Public Function Execute(Optional pManuelMode As Boolean = False, Optional pFluxName As String = Nothing) As Boolean
        Try

            InitCnx(SocieteName)
            ' Combined result of the flows run so far. In manual mode it also gates the loop, so
            ' after one flow fails the later flows are skipped.
            Dim SocietyOK = True
            ' Keeps only the flows that actually ran, so the error summary below doesn't read
            ' stale codes from skipped flows.
            Dim ExecutedFlux As New Collection
            For Each AutoCreateParam As clsSDOneAutoCreateParams In AutoCreateFluxDossier
                ' And/AndAlso bind tighter than OrElse, so this reads (manual And no failure yet)
                ' OrElse (automatic AndAlso schedule present AndAlso executable). A flow with no
                ' Plannif can therefore run only in manual mode.
                If pManuelMode And SocietyOK OrElse Not pManuelMode AndAlso Not AutoCreateParam.Plannif Is Nothing AndAlso AutoCreateParam.Plannif.isExecutable Then
                    If pFluxName Is Nothing OrElse AutoCreateParam.Name = pFluxName Then
                        ExecutedFlux.Add(AutoCreateParam)
                        SocietyOK = SocietyOK And AutoCreateParam.Execute(pManuelMode)
                        ' Only scheduled runs update LastExecution. The Save call below persists
                        ' the new timestamp.
                        If Not pManuelMode Then AutoCreateParam.Plannif.LastExecution = Now
                    End If
                End If
            Next

            LastErrorString = ""

            If Not SocietyOK Then
                LastErrorString = "Erreurs détectées lors de l'exécution sur " & SocieteName & " : "
                For Each AutoCreateParam As clsSDOneAutoCreateParams In ExecutedFlux
                    ' A flow's error code is 0 after a clean run and non-zero once adderror was
                    ' called, so only failing flows are listed.
                    If AutoCreateParam.LastErrorCode <> 0 Then
                        LastErrorString &= vbNewLine & "Flux " & AutoCreateParam.Name & " : " & AutoCreateParam.LastErrorString & "(#ERR : " & AutoCreateParam.LastErrorCode.ToString & ")"
                    End If
                Next
            End If
            ' Saving happens after every completed run, success or not, which is what stores the
            ' LastExecution values set above.
            Save()
            Return SocietyOK
        Catch ex As Exception
            Throw New Exception("Exception sur connexion " & SocieteName & " : " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Serializes the object with the SOAP formatter, which goes through GetObjectData below, and
    ''' returns the bytes decoded as UTF-8 text. Load and Save rely on this as the stored form.
    ''' </summary>
    Public Function ToXML() As String
        Dim MemStream As New IO.MemoryStream
        Dim sSerializer As New Runtime.Serialization.Formatters.Soap.SoapFormatter
        sSerializer.Serialize(MemStream, Me)
        Return System.Text.Encoding.UTF8.GetString(MemStream.ToArray)
    End Function
    ''' <summary>
    ''' Reverses ToXML. The text is encoded into a byte buffer and deserialized through the
    ''' serialization constructor.
    ''' </summary>
    Public Shared Function FromXML(sXML As String) As clsSDOneParamsSociete
        Dim sSerializer As New Runtime.Serialization.Formatters.Soap.SoapFormatter
        ' VB array bounds are inclusive, so this buffer holds Length*2+1 bytes. GetBytes fills
        ' only the start, and the stream covers the whole buffer.
        Dim byteArray(sXML.Length * 2) As Byte
        System.Text.Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, byteArray, 0)
        Dim MemStream As New IO.MemoryStream(byteArray)
        sSerializer.TypeFormat = System.Runtime.Serialization.Formatters.FormatterTypeStyle.XsdString

        Return sSerializer.Deserialize(MemStream)
    End Function
    ''' <summary>
    ''' One flow that creates dossiers. Each row returned by Requete becomes a dossier that is
    ''' validated, added, and optionally linked to the source document. Only the settings fields are
    ''' serialized, while error tracking and the current dossier are runtime state reset on each
    ''' Execute.
    ''' </summary>
    <Serializable()>
    Public Class clsSDOneAutoCreateParams
        Implements Runtime.Serialization.ISerializable


        ''' <summary>
        ''' Matched exactly against pFluxName in the society's Execute, and used as the prefix of
        ''' every log line of this flow.
        ''' </summary>
        Public Name As String
        ''' <summary>
        ''' SQL run as-is. Each column must be DocEntry, ObjType, a "U_" user field known to
        ''' clsDossier, or a member name of clsDossier. A column that fits none of these fails its
        ''' row.
        ''' </summary>
        Public Requete As String
        ''' <summary>
        ''' When True, each created dossier's code is written into the source document identified by
        ''' the row's DocEntry and ObjType columns.
        ''' </summary>
        Public AffectNewDossier As Boolean
        ''' <summary>
        ''' When True, the dossier code overwrites any existing value on the document. When False,
        ''' only empty or null values are filled.
        ''' </summary>
        Public ForceAffectation As Boolean
        ''' <summary>
        ''' When True, the code must come from the query row. When False, it is generated from the
        ''' service counter.
        ''' </summary>
        Public ManualDossier As Boolean
        Public Plannif As ObsaTix.ExecutionProperties


        ''' <summary>
        ''' Stored as a string and converted with CInt on read. initErrors sets "0" and adderror
        ''' sets -1 unless another code is given.
        ''' </summary>
        Private _LastErrorCode As String


        Public ReadOnly Property LastErrorCode() As Integer
            Get
                Return CInt(_LastErrorCode)
            End Get
        End Property
        ''' <summary>
        ''' Counts messages kept in _LastErrorString. It caps the text while every error is still
        ''' logged.
        ''' </summary>
        Private ErrCount As Integer = 0
        Private ErrorMaxReached As Boolean = False
        Private Sub initErrors()
            ErrCount = 0
            _LastErrorCode = 0
            _LastErrorString = ""
            ErrorMaxReached = False
        End Sub
        Private _LastErrorString As String
        Public ReadOnly Property LastErrorString() As String
            Get
                If ErrorMaxReached = True Then
                    Return _LastErrorString & vbNewLine & "Nombres d'erreur trop important. Consulter les logs pour obtenir la liste complètes des erreurs"
                End If
                Return _LastErrorString
            End Get
        End Property
        Private CurrentDossier As String = ""
        ''' <summary>
        ''' Logs every error, tagged with the dossier code once one is known, and sets the error
        ''' code. The text keeps messages while ErrCount &lt;= 100, so 101 messages at most. From
        ''' the 102nd on, messages are only logged and ErrorMaxReached makes LastErrorString append
        ''' the "see the logs" notice.
        ''' </summary>
        Private Sub adderror(ByVal ErrorString As String, Optional ByVal errorcode As Integer = -1)
            _LastErrorCode = errorcode
            clsSDOne.logger.AddLog(Name & " : " & IIf(CurrentDossier <> "", "(Dossier '" & CurrentDossier & "') ", "") & ErrorString, clsGeneralSetting.Logger.En_LogDetail.Normal)

            If ErrCount <= 100 Then
                _LastErrorString += IIf(_LastErrorString = "", "", vbNewLine) & ErrorString
                ErrCount += 1
            Else
                ErrorMaxReached = True
            End If

        End Sub
        ''' <summary>
        ''' Returns False if any row failed. In manual mode it returns at the first failing row
        ''' without processing the rest, while in automatic mode it keeps going. Success is never
        ''' reset to True, so one failure marks the whole run.
        ''' </summary>
        Public Function Execute(pManuelMode As Boolean) As Boolean
            ' Clears errors from a previous run so LastErrorCode and LastErrorString describe this
            ' run only.
            initErrors()
            Try
                Dim Success As Boolean = True
                Using oCompanySBO As New SBOTools.DI.BusinessObjectManager(Nothing)

                    Dim oRecordset As SAPbobsCOM.Recordset
                    oRecordset = oCompanySBO.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                    logger.AddLog("Début de l'exécution du flux " & Name, 3)

                    logger.AddLog("Récupération des données paramétrées " & Name, 5)

                    '___________________________________________
                    '
                    'Récupération des référentiels
                    '___________________________________________
                    Dim lstDossierStatus As New Hashtable

                    ' The four fixed status codes are accepted as they are. Codes read from
                    ' @IXVINOR_DOSSIERSTATUS are accepted only with a "U" prefix. Hashtable.Add
                    ' throws on a duplicate key, which ends the run through the outer Catch.
                    lstDossierStatus.Add("A", "A")
                    lstDossierStatus.Add("W", "A")
                    lstDossierStatus.Add("C", "A")
                    lstDossierStatus.Add("O", "A")

                    oRecordset.DoQuery("SELECT ""Code"" from ""@IXVINOR_DOSSIERSTATUS""")
                    While Not oRecordset.EoF
                        lstDossierStatus.Add("U" & oRecordset.Fields.Item(0).Value.ToString, "U" & oRecordset.Fields.Item(0).Value.ToString)
                        oRecordset.MoveNext()
                    End While

                    ' Holds the valid dossier type codes that TypeDossier is checked against
                    ' during validation.
                    Dim lstDossierType As New Hashtable

                    oRecordset.DoQuery("SELECT ""Code"" from ""@IXVINOR_DOSSIERSTYPE""")
                    While Not oRecordset.EoF
                        lstDossierType.Add(oRecordset.Fields.Item(0).Value.ToString, oRecordset.Fields.Item(0).Value.ToString)
                        oRecordset.MoveNext()
                    End While

                    logger.AddLog(Name & " : Requete : " & Requete, 6)
                    oRecordset.DoQuery(Requete)

                    ' An empty result is not an error. The loop below is skipped and Success stays
                    ' True.
                    If oRecordset.EoF Then logger.AddLog(Name & " : Aucun dossier à créer", 6)

                    While Not oRecordset.EoF

                        ' A fresh dossier and a fresh business object manager per row keep one
                        ' row's values and queries from leaking into the next. Leaving through
                        ' DossierSuivant still disposes the manager, since the label sits inside
                        ' the Using block.
                        Dim oDossier As New clsDossier
                        CurrentDossier = ""

                        Using oCompanyDossier As New SBOTools.DI.BusinessObjectManager(Nothing)
                            Dim oRecordsetDossier As SAPbobsCOM.Recordset = oCompanyDossier.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                            '___________________________________________
                            '
                            'Récupération des informations
                            '___________________________________________

                            For Each oField As SAPbobsCOM.Field In oRecordset.Fields
                                Select Case oField.Name
                                    ' These columns identify the source document for the
                                    ' assignment step and are read directly from the row there,
                                    ' not copied into the dossier.
                                    Case "DocEntry", "ObjType"
                                        Continue For
                                    Case Else
                                        Try
                                            ' Columns starting with "U_" in any case go into the
                                            ' dossier's userfields dictionary, which must already
                                            ' hold that exact name. Other columns are set by
                                            ' reflection on the clsDossier member with the same
                                            ' name.
                                            If oField.Name.ToUpper.StartsWith("U_") Then
                                                If Not oDossier.userfields.ContainsKey(oField.Name) Then
                                                    Throw New Exception("La zone " & oField.Name & " n'existe pas")
                                                End If
                                                oDossier.userfields(oField.Name) = oField.Value
                                            Else
                                                Dim colMember As Reflection.MemberInfo
                                                logger.AddLog(Name & " : Recupération du membre " & oField.Name, 6)
                                                colMember = ReflectorTools.GetMemberInfo(oDossier, oField.Name)
                                                logger.AddLog(Name & " : Inscription de la valeur " & oField.Value.ToString & " dans le membre " & oField.Name, 6)
                                                ReflectorTools.SetValueInMember(oDossier, colMember, oField.Value, Nothing)
                                            End If
                                        Catch ex As Exception
                                            ' The first column that cannot be written abandons the
                                            ' row. No transaction has started yet, so nothing
                                            ' needs rolling back.
                                            adderror("Echec de l'inscription de la valeur " & oField.Value.ToString & " dans le champ " & oField.Name & " : " & ex.Message)
                                            Success = False
                                            GoTo DossierSuivant
                                        End Try
                                End Select
                            Next


                            ' The counter update, dossier add and document updates all happen
                            ' inside this transaction. They are committed together only on full
                            ' success; every other path ends in the rollback after the Using
                            ' block.
                            SBOTools.StartTransaction()
                            '___________________________________________
                            '
                            'Génération du code affaire
                            '___________________________________________
                            Dim lQry As String
                            If Not ManualDossier Then
                                'Genération du code affaire
                                logger.AddLog(Name & " : Génération du code dossier ...", 4)

                                ' Repeats until a generated code is not found by the existence
                                ' query at the end of the body. Each pass consumes one counter
                                ' value, so codes already used in @IXVINOR_DOSSIER are skipped
                                ' over.
                                Do While oDossier.Code = "" OrElse Not oRecordsetDossier.EoF
                                    oRecordsetDossier.DoQuery("Select * from OUDP where ""Code"" ='" & oDossier.Service & "'")

                                    If Not oRecordsetDossier.EoF Then 'on a le service 
                                        'Récupération des informations de compteur
                                        Dim qteMaxPartieInc As Integer = CInt(oRecordsetDossier.Fields.Item("U_IXVINOR_Cpt").Value)
                                        Dim qtePartieFixe As Integer = 5 - oRecordsetDossier.Fields.Item("U_IXVINOR_Cpt").Value


                                        'Génération du code dossier
                                        oDossier.Code = oRecordsetDossier.Fields.Item("Name").Value.ToString.Substring(0, 3) & oRecordsetDossier.Fields.Item("U_IXVINOR_Next").Value.ToString


                                        'Incrémentation du compteur
                                        lQry = "Update OUDP set ""U_IXVINOR_Next""='" & oRecordsetDossier.Fields.Item("U_IXVINOR_Next").Value.ToString.Substring(0, qtePartieFixe) &
                                              (Integer.Parse(oRecordsetDossier.Fields.Item("U_IXVINOR_Next").Value.ToString.Substring(qtePartieFixe, qteMaxPartieInc)) + 1).ToString.PadLeft(qteMaxPartieInc, "0") &
                                              "' where ""Code"" ='" & oDossier.Service.ToString & "'"
                                        oRecordsetDossier.DoQuery(lQry)

                                    Else
                                        ' The service code on the dossier matched no OUDP row, so
                                        ' no counter exists and the row is abandoned with its
                                        ' transaction rolled back.
                                        adderror("Echec lors de la génération du code dossier : le service n'est pas valide ")
                                        Success = False
                                        GoTo DossierSuivant
                                    End If
                                    oRecordsetDossier.DoQuery("Select 1 from ""@IXVINOR_DOSSIER"" where ""Code"" ='" & StrClean(oDossier.Code, False) & "'")
                                Loop
                                logger.AddLog(Name & " : Génération du code dossier effectuée : " & oDossier.Code, 5)
                            Else
                                logger.AddLog(Name & " : Code dossier manuel : " & oDossier.Code, 4)
                            End If

                            logger.AddLog(Name & " : Vérifications dossier ... ", 4)
                            '___________________________________________
                            '
                            'Vérifications dossier
                            '___________________________________________

                            If oDossier.Code = "" Then
                                adderror("Code dossier non renseigné")
                                Success = False
                            Else
                                ' Once the code is known, adderror includes it in every later log
                                ' line for this row.
                                CurrentDossier = oDossier.Code

                                ' Checks run in order and only the first failing one is reported.
                                ' Any failure skips the add and the commit, so the rollback below
                                ' discards the counter update. A value of -10 in Service,
                                ' Responsable or Commercial is treated as not filled in.
                                If oDossier.TypeDossier = "" OrElse Not lstDossierType.ContainsKey(oDossier.TypeDossier) Then
                                    adderror("Type dossier """ & oDossier.TypeDossier & """ non valide")
                                    Success = False
                                ElseIf oDossier.CardCode = "" Then
                                    adderror("Code client non renseigné")
                                    Success = False
                                ElseIf oDossier.Service = -10 Then
                                    adderror("Service non renseigné")
                                    Success = False
                                ElseIf oDossier.DateDebut = Nothing Then
                                    adderror("Date de début non renseigné")
                                    Success = False
                                ElseIf Not lstDossierStatus.ContainsKey(oDossier.Status) Then
                                    adderror("Statut non valide")
                                    Success = False
                                ElseIf oDossier.Responsable = -10 Then
                                    adderror("Responsable non renseigné")
                                    Success = False
                                ElseIf oDossier.Commercial = -10 Then
                                    adderror("Commercial non renseigné")
                                    Success = False
                                ElseIf oDossier.Libelle = "" Then
                                    adderror("Libelle non renseigné")
                                    Success = False
                                Else

                                    logger.AddLog(Name & " : Ajout du dossier dans sap", 4)

                                    Try
                                        ' A failure here jumps past the commit, so the generated
                                        ' counter value is rolled back together with the failed
                                        ' add.
                                        oDossier.Add()
                                    Catch ex As Exception
                                        adderror("Echec de l'ajout du dossier " & oDossier.Code & " : " & ex.Message)
                                        Success = False
                                        GoTo DossierSuivant
                                    End Try

                                    logger.AddLog(Name & " : Dossier créée : " & oDossier.Code, 5)

                                    If AffectNewDossier Then
                                        logger.AddLog(Name & " : Affectation du dossier au document", 4)
                                        ' Both stay -1 if the query has no DocEntry or ObjType
                                        ' column or their values don't convert to Integer. The
                                        ' empty Catch leaves that case to the check below.
                                        Dim pEntry As Integer = -1
                                        Dim pObjType As Integer = -1
                                        Try
                                            pEntry = CInt(oRecordset.Fields.Item("DocEntry").Value)
                                            pObjType = CInt(oRecordset.Fields.Item("ObjType").Value)
                                        Catch ex As Exception

                                        End Try

                                        If pEntry = -1 OrElse pObjType = -1 Then
                                            adderror("Impossible d'affecter le dossier : le document n'est pas sépcifié.")
                                            Success = False
                                            GoTo DossierSuivant
                                        Else
                                            Dim UDTPrefix As String
                                            ' Maps the document's object type to the table prefix
                                            ' used below. The header table is "O" plus the prefix
                                            ' and the line table is the prefix plus "1". Any other
                                            ' type is reported and rolls back the new dossier.
                                            Select Case pObjType
                                                Case 23
                                                    UDTPrefix = "QUT"
                                                Case 17
                                                    UDTPrefix = "RDR"
                                                Case 15
                                                    UDTPrefix = "DLN"
                                                Case 16
                                                    UDTPrefix = "RDN"
                                                Case 13
                                                    UDTPrefix = "INV"
                                                Case 14
                                                    UDTPrefix = "RIN"
                                                Case 540000006
                                                    UDTPrefix = "PQT"
                                                Case 22
                                                    UDTPrefix = "POR"
                                                Case 20
                                                    UDTPrefix = "PDN"
                                                Case 21
                                                    UDTPrefix = "RPD"
                                                Case 18
                                                    UDTPrefix = "PCH"
                                                Case 19
                                                    UDTPrefix = "RPC"
                                                Case Else
                                                    adderror("ObjType " & pObjType.ToString & " non géré")
                                                    Success = False
                                                    GoTo DossierSuivant
                                            End Select


                                            ' Both the header and its lines are updated, so the
                                            ' document and all its lines carry the same dossier
                                            ' code.
                                            If ForceAffectation Then
                                                oRecordsetDossier.DoQuery("UPDATE O" & UDTPrefix & " SET ""U_IXVINOR_Dossier""='" & StrClean(oDossier.Code, False) & "' where ""DocEntry""= " & pEntry.ToString)
                                                oRecordsetDossier.DoQuery("UPDATE " & UDTPrefix & "1 SET ""U_IXVINOR_Dossier""='" & StrClean(oDossier.Code, False) & "' where ""DocEntry""= " & pEntry.ToString)
                                            Else
                                                oRecordsetDossier.DoQuery("UPDATE O" & UDTPrefix & " SET ""U_IXVINOR_Dossier""='" & StrClean(oDossier.Code, False) & "' where COALESCE(""U_IXVINOR_Dossier"",'') ='' and ""DocEntry""= " & pEntry.ToString)
                                                oRecordsetDossier.DoQuery("UPDATE " & UDTPrefix & "1 SET ""U_IXVINOR_Dossier""='" & StrClean(oDossier.Code, False) & "' where COALESCE(""U_IXVINOR_Dossier"",'') ='' and ""DocEntry""= " & pEntry.ToString)
                                            End If

                                        End If
                                    End If

                                    ' Reached only when every step for this row succeeded.
                                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")


                                End If
                            End If

DossierSuivant:
                        End Using

                        ' Any path that skipped the commit, whether a validation failure or a jump
                        ' to DossierSuivant, still has an open transaction and rolls it back here.
                        If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")

                        ' In manual mode the first failing row ends the flow immediately, leaving
                        ' the remaining rows unprocessed.
                        If pManuelMode AndAlso Not Success Then
                            Return Success
                        End If
                        oRecordset.MoveNext()
                    End While
                    logger.AddLog(Name & " : Fin du traitement ", 3)
                    Return Success
                End Using

            Catch ex As Exception
                ' An unexpected exception also rolls back the open transaction before being
                ' rethrown, prefixed with the flow name.
                If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New Exception(Name & " : Exception : " & ex.Message, ex)
            End Try
        End Function
        ''' <summary>
        ''' Same SOAP-to-UTF-8 scheme as the society's ToXML, applied to a single flow.
        ''' </summary>
        Public Function ToXML() As String
            Dim MemStream As New IO.MemoryStream
            Dim sSerializer As New Runtime.Serialization.Formatters.Soap.SoapFormatter
            sSerializer.Serialize(MemStream, Me)
            Return System.Text.Encoding.UTF8.GetString(MemStream.ToArray)
        End Function
        Public Shared Function FromXML(sXML As String) As clsSDOneParamsSociete.clsSDOneAutoCreateParams
            Dim sSerializer As New Runtime.Serialization.Formatters.Soap.SoapFormatter
            Dim byteArray(sXML.Length * 2) As Byte
            System.Text.Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, byteArray, 0)
            Dim MemStream As New IO.MemoryStream(byteArray)
            sSerializer.TypeFormat = System.Runtime.Serialization.Formatters.FormatterTypeStyle.XsdString

            Return sSerializer.Deserialize(MemStream)
        End Function
        ''' <summary>
        ''' Writes only the six settings fields. Error state and CurrentDossier are never
        ''' serialized. The empty Catch swallows any failure, leaving later fields unwritten.
        ''' </summary>
        Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
            Try
                info.AddValue("Name", Name)
                info.AddValue("Requete", Requete)
                info.AddValue("AffectNewDossier", AffectNewDossier)
                info.AddValue("ForceAffectation", ForceAffectation)
                info.AddValue("ManualDossier", ManualDossier)
                info.AddValue("Plannif", Plannif)
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Deserialization constructor reading back the six fields in order. If one entry is
        ''' missing or mistyped, the swallowed exception leaves it and every field after it at
        ''' default values.
        ''' </summary>
        Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

            Try
                Name = info.GetString("Name")
                Requete = info.GetString("Requete")
                AffectNewDossier = info.GetBoolean("AffectNewDossier")
                ForceAffectation = info.GetBoolean("ForceAffectation")
                ManualDossier = info.GetBoolean("ManualDossier")
                Plannif = info.GetValue("Plannif", GetType(ObsaTix.ExecutionProperties))
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Used when a flow is built in code rather than restored from SOAP text.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' The society is stored as its name plus the flow collection. Each flow in the collection is
    ''' serialized through its own GetObjectData.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            info.AddValue("SocieteName", SocieteName)
            info.AddValue("AutoCreateFluxDossier", AutoCreateFluxDossier)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Restores the name and flow collection. On failure the exception is swallowed, so
    ''' AutoCreateFluxDossier keeps its empty initial Collection if it was not read.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        Try
            SocieteName = info.GetString("SocieteName")
            AutoCreateFluxDossier = info.GetValue("AutoCreateFluxDossier", GetType(Collection))
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Used to create a new society object directly rather than through Load or FromXML.
    ''' </summary>
    Public Sub New()

    End Sub
End Class
