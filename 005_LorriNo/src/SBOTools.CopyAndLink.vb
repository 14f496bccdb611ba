' Copies SAP Business One DI API business objects through their XML export, and unlinks or relinks
' service contracts from customer equipment cards. The Copy functions export an object with
' GetAsXML, strip read-only elements, and read the result into a fresh object that they return
' without adding it. UnLinkServiceContract turns a serial-based contract into an item-group
' contract after saving its lines in colBackupLinkServiceContract under the contract ID string.
' ReLinkServiceContract later restores the contract from that entry and removes the entry. The
' equipment-card pair wraps those two over every contract that names a card, keeping the contract
' IDs in colBackupLinkCustomerEquipmentCard, so unlink must run before relink for anything to be
' restored. Most failures are reported through LastErrorNum, LastErrorString and LastErrorSource
' together with a False or Nothing return.
#Region "Imports"
Imports SAPbobsCOM
Imports System.Xml
Imports System.Data
Imports SAPbouiCOM

Imports ObsaTix
Imports System.Reflection
#End Region

Partial Public Class SBOTools

#Region "Variables"

    ''' <summary>
    ''' Item group written into every contract line by UnLinkServiceContract; it stays 0 until
    ''' something assigns it.
    ''' </summary>
    Public Shared oItemGroupsDeLink As Integer
#End Region

#Region "Done"
    ''' <summary>
    ''' Finds the first line of pObjectDest whose writable, non-excluded properties all equal those
    ''' of pObjectSource, and returns its zero-based index, or -1 when no line matches or the type
    ''' has no Count. Properties are found by reflection on the interop interface named "I" &amp;
    ''' pTypeObjSBO, so pTypeObjSBO must be an interop class name. pObjectSource is read at whatever
    ''' line it already points to; only the destination is moved.
    ''' </summary>
    Public Overloads Shared Function checkAllLines(ByRef pObjectSource As Object, ByRef pObjectDest As Object, ByVal pTypeObjSBO As String, ByVal exlusions As ArrayList) As Integer
        Dim i As Integer
        Dim j As Integer
        Dim f As PropertyInfo
        Dim ObjTypeReference As Type
        Dim argum As Object = New Object
        Dim vRetour As Integer

        ' argum is the one-element argument array reused for each SetCurrentLine call.
        argum = New Object() {Nothing}

        ObjTypeReference = Type.[GetType]("SAPbobsCOM." & pTypeObjSBO & ",Interop.SAPbobsCOM", False, True)

        If Not ObjTypeReference.GetInterface("I" & pTypeObjSBO).GetProperty("Count") Is Nothing Then

            ' Count is read once when the loop starts, and loop value i maps to index i - 1.
            ' Example: with Count 3, indexes 0, 1 and 2 are tried in turn, and the loop stops at
            ' the first full match.
            For i = 1 To ObjTypeReference.GetInterface("I" & pTypeObjSBO).GetProperty("Count").GetValue(pObjectDest, Nothing)
                argum(0) = i - 1
                ' vRetour is an Integer, so True stores -1 and False stores 0; the If below tests
                ' for non-zero.
                vRetour = True
                ObjTypeReference.GetInterface("I" & pTypeObjSBO).GetMethod("SetCurrentLine").Invoke(pObjectDest, argum)
                For Each f In ObjTypeReference.GetInterface("I" & pTypeObjSBO).GetProperties
                    ' Property types whose names start with SAPbobsCOM.Bo are skipped; every other
                    ' property type, inside the interop namespace or not, is compared.
                    If (f.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso Not f.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo")) OrElse (Not f.PropertyType.ToString.StartsWith("SAPbobsCOM")) Then
                        If f.CanWrite = True AndAlso exlusions.Contains(f.Name) = False Then
                            ' A property that throws on read or on comparison is ignored, so it
                            ' counts as matching.
                            Try
                                If ObjTypeReference.GetInterface("I" & pTypeObjSBO).GetProperty(f.Name).GetValue(pObjectDest, Nothing) <> ObjTypeReference.GetInterface("I" & pTypeObjSBO).GetProperty(f.Name).GetValue(pObjectSource, Nothing) Then
                                    vRetour = False
                                End If
                            Catch
                            End Try
                        End If
                    End If
                Next
                If vRetour Then
                    Return i - 1
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Returns an unsaved business partner of the destination company filled from
    ''' pBusinessPartner's XML, or Nothing on an exception. With no companies given, both default to
    ''' SBOcomp, so the copy stays in the same company. Because the parameters are ByRef, a caller
    ''' who passes a variable holding Nothing gets the defaulted company back in it.
    ''' </summary>
    Public Shared Function CopyBusinessPartner(ByVal pBusinessPartner As SAPbobsCOM.BusinessPartners, Optional ByRef pSBOCompSource As SAPbobsCOM.Company = Nothing, Optional ByRef pSBOCompDestination As SAPbobsCOM.Company = Nothing) As SAPbobsCOM.BusinessPartners

        Dim vXMLDoc As New XmlDocument
        Dim vBusinessPartnerTarget As SAPbobsCOM.BusinessPartners

        Try
            If pSBOCompSource Is Nothing Then pSBOCompSource = SBOcomp
            If pSBOCompDestination Is Nothing Then pSBOCompDestination = pSBOCompSource

            vBusinessPartnerTarget = pSBOCompDestination.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
            ' Export settings are set on the source company before GetAsXML, so the XML comes out
            ' in import mode as a string.
            pSBOCompSource.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
            pSBOCompSource.XMLAsString = True

            vXMLDoc.InnerXml = StrCleanInnerXML(pBusinessPartner.GetAsXML, False)

            ' Strips elements that are not written back on import; it also sets LastErrorNum,
            ' which is checked below.
            XMLRemoveReadOnly(vXMLDoc, "BusinessPartners", "/BOM/BO", Nothing)

            ' Above version 882000 the row's Series element is removed. If the row has no Series
            ' element, RemoveChild receives Nothing and throws, and the Catch returns Nothing.
            If pSBOCompDestination.Version > 882000 Then
                vXMLDoc.SelectSingleNode("//BOM/BO/BusinessPartners/row").RemoveChild(vXMLDoc.SelectSingleNode("//BOM/BO/BusinessPartners/row/Series"))
            End If

            ' XMLRemoveReadOnly sets LastErrorNum, so the import runs only when it cleaned the
            ' XML.
            If LastErrorNum = 0 Then
                ' The file is written on every path that reaches here, but only the branch for
                ' version 881000 and below reads it back.
                vXMLDoc.Save("c:\tmp_import.xml")

                ' Newer versions read the XML string straight into the target's Browser; older
                ' ones rebuild the target from the saved file, replacing the object created above.
                If pSBOCompDestination.Version > 881000 Then
                    pSBOCompDestination.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
                    pSBOCompDestination.XMLAsString = True

                    vBusinessPartnerTarget.Browser.ReadXml(StrCleanInnerXMLForDIAPI(vXMLDoc.OuterXml), 0)
                Else
                    vBusinessPartnerTarget = pSBOCompDestination.GetBusinessObjectFromXML("c:\tmp_import.xml", 0)
                End If
            End If

            ' When LastErrorNum was non-zero the target is returned empty rather than as Nothing,
            ' so callers must check LastErrorNum as well.
            Return vBusinessPartnerTarget

        Catch ex As Exception

            ' Keeps the XML as it stood at failure, where the folder can be written; the error
            ' fields below are set either way.
            Try : vXMLDoc.Save("C:\CopyFailed.xml") : Catch : End Try
            LastErrorNum = -1
            LastErrorString = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies a customer equipment card within SBOcomp through XML and returns an unsaved object,
    ''' or Nothing on error. Unlike CopyBusinessPartner, it leaves LastErrorNum untouched on failure
    ''' and sets only LastErrorString.
    ''' </summary>
    Public Shared Function CopyCustomerEquipmentCards(ByVal pCustomerEquipmentCards As SAPbobsCOM.CustomerEquipmentCards) As SAPbobsCOM.CustomerEquipmentCards
        Dim CustomerEquipmentCardsTarget As SAPbobsCOM.CustomerEquipmentCards
        Dim propInfo As PropertyInfo
        Dim ObjTypeReference As Type
        Dim xmlDoc As XmlDocument

        Try
            xmlDoc = New XmlDocument
            CustomerEquipmentCardsTarget = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
            SBOcomp.XMLAsString = True
            xmlDoc.InnerXml = StrCleanInnerXML(pCustomerEquipmentCards.GetAsXML, False)

            ' The interop interface's properties that have no setter name the elements removed
            ' from the row before import.
            ObjTypeReference = Type.[GetType]("SAPbobsCOM.CustomerEquipmentCards,Interop.SAPbobsCOM", False, True)

            ' A document without the row element makes this SelectSingleNode chain throw, which
            ' ends in the Catch.
            For Each propInfo In ObjTypeReference.GetInterface("ICustomerEquipmentCards").GetProperties
                ' Only a direct child of row is removed; a node of that name elsewhere in the
                ' document is left.
                If propInfo.CanWrite = False AndAlso (xmlDoc.SelectSingleNode("/BOM/BO/CustomerEquipmentCards/row").SelectSingleNode(propInfo.Name) IsNot Nothing) Then
                    xmlDoc.SelectSingleNode("/BOM/BO/CustomerEquipmentCards/row").RemoveChild(xmlDoc.SelectSingleNode("/BOM/BO/CustomerEquipmentCards/row").SelectSingleNode(propInfo.Name))
                End If
            Next

            CustomerEquipmentCardsTarget.Browser.ReadXml(StrCleanInnerXMLForDIAPI(xmlDoc.OuterXml), 0)

            Return CustomerEquipmentCardsTarget

        Catch ex As Exception
            LastErrorString = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same steps as CopyCustomerEquipmentCards, applied to a service contract. The returned object
    ''' is not added, and on error only LastErrorString is set.
    ''' </summary>
    Public Shared Function CopyServiceContracts(ByVal pServiceContracts As SAPbobsCOM.ServiceContracts) As SAPbobsCOM.ServiceContracts
        Dim ServiceContractsTarget As SAPbobsCOM.ServiceContracts
        Dim propInfo As PropertyInfo
        Dim ObjTypeReference As Type
        Dim xmlDoc As XmlDocument

        Try
            xmlDoc = New XmlDocument
            ServiceContractsTarget = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
            SBOcomp.XMLAsString = True
            xmlDoc.InnerXml = StrCleanInnerXML(pServiceContracts.GetAsXML, False)

            ObjTypeReference = Type.[GetType]("SAPbobsCOM.ServiceContracts,Interop.SAPbobsCOM", False, True)

            For Each propInfo In ObjTypeReference.GetInterface("IServiceContracts").GetProperties
                ' The same rule applies: only a direct child of row is removed.
                If propInfo.CanWrite = False AndAlso (xmlDoc.SelectSingleNode("/BOM/BO/ServiceContracts/row").SelectSingleNode(propInfo.Name) IsNot Nothing) Then
                    xmlDoc.SelectSingleNode("/BOM/BO/ServiceContracts/row").RemoveChild(xmlDoc.SelectSingleNode("/BOM/BO/ServiceContracts/row").SelectSingleNode(propInfo.Name))
                End If
            Next

            ServiceContractsTarget.Browser.ReadXml(StrCleanInnerXMLForDIAPI(xmlDoc.OuterXml), 0)

            Return ServiceContractsTarget

        Catch ex As Exception
            LastErrorString = ex.Message
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Copies the header terms of one service contract object onto another: type, description,
    ''' dates, status, coverage flags, response and resolution times, reminder, and the per-day
    ''' service hours. Lines, user fields and the customer are left as they are, and nothing is
    ''' saved; the caller must Update or Add CSDestination.
    ''' </summary>
    Public Shared Sub CopyInfosOfCS(ByRef CSSource As SAPbobsCOM.ServiceContracts, ByRef CSDestination As SAPbobsCOM.ServiceContracts)
        CSDestination.Description = CSSource.Description
        CSDestination.ContractType = CSSource.ContractType
        CSDestination.EndDate = CSSource.EndDate
        CSDestination.FridayEnabled = CSSource.FridayEnabled
        CSDestination.FridayEnd = CSSource.FridayEnd
        CSDestination.FridayStart = CSSource.FridayStart
        CSDestination.IncludeHolidays = CSSource.IncludeHolidays
        CSDestination.IncludeLabor = CSSource.IncludeLabor
        CSDestination.IncludeParts = CSSource.IncludeParts
        CSDestination.IncludeTravel = CSSource.IncludeTravel
        CSDestination.MondayEnabled = CSSource.MondayEnabled
        CSDestination.MondayEnd = CSSource.MondayEnd
        CSDestination.MondayStart = CSSource.MondayStart
        CSDestination.ReminderTime = CSSource.ReminderTime
        CSDestination.RemindUnit = CSSource.RemindUnit
        CSDestination.Renewal = CSSource.Renewal
        CSDestination.ResolutionTime = CSSource.ResolutionTime
        CSDestination.ResolutionUnit = CSSource.ResolutionUnit
        CSDestination.ResponseTime = CSSource.ResponseTime
        CSDestination.ResponseUnit = CSSource.ResponseUnit
        CSDestination.SaturdayEnabled = CSSource.SaturdayEnabled
        CSDestination.SaturdayEnd = CSSource.SaturdayEnd
        CSDestination.SaturdayStart = CSSource.SaturdayStart
        CSDestination.ServiceType = CSSource.ServiceType
        CSDestination.Status = CSSource.Status
        CSDestination.StartDate = CSSource.StartDate
        CSDestination.SundayEnabled = CSSource.SundayEnabled
        CSDestination.SundayEnd = CSSource.SundayEnd
        CSDestination.SundayStart = CSSource.SundayStart
        CSDestination.TerminationDate = CSSource.TerminationDate
        CSDestination.ThursdayEnabled = CSSource.ThursdayEnabled
        CSDestination.ThursdayEnd = CSSource.ThursdayEnd
        CSDestination.ThursdayStart = CSSource.ThursdayStart
        CSDestination.TuesdayEnabled = CSSource.TuesdayEnabled
        CSDestination.TuesdayEnd = CSSource.TuesdayEnd
        CSDestination.TuesdayStart = CSSource.TuesdayStart
        CSDestination.WednesdayEnabled = CSSource.WednesdayEnabled
        CSDestination.WednesdayEnd = CSSource.WednesdayEnd
        CSDestination.WednesdayStart = CSSource.WednesdayStart
    End Sub

#End Region

#Region "UnLink / ReLink"
    ''' <summary>
    ''' Converts contract pContractID to an item-group contract and clears its serial and equipment
    ''' references, after storing its type and lines so that ReLinkServiceContract can restore them.
    ''' Returns True when done, or when the contract is already of item-group or customer type.
    ''' There is no Try here: a non-numeric ID, or an ID already present in the backup collection,
    ''' throws to the caller.
    ''' </summary>
    Public Shared Function UnLinkServiceContract(ByVal pContractID As String) As Boolean
        Dim oRecordSet As SAPbobsCOM.Recordset
        Dim oServiceContracts As SAPbobsCOM.ServiceContracts
        Dim backup As structBackupLinkServiceContract
        Dim backupLine As structBackupLinkServiceContract_Line
        Dim i As Integer
        Dim field As SAPbobsCOM.Field

        oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ")", 5)
        oServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        If oServiceContracts.GetByKey(CInt(pContractID)) = False Then
            LastErrorNum = -1
            LastErrorString = "Contrat N°" & pContractID.ToString & " introuvable ou inaccessible"
            LastErrorSource = "UnLinkServiceContract"
            ObsaTix.Objets.ReleaseComObject(oRecordSet)
            ObsaTix.Objets.ReleaseComObject(oServiceContracts)
            Return False
        End If

        If oServiceContracts.ContractType = SAPbobsCOM.BoContractTypes.ct_ItemGroup Or oServiceContracts.ContractType = SAPbobsCOM.BoContractTypes.ct_Customer Then
            AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ") : Contrat déjà de type groupe d'article ou client ; délinkage inutile", 5)
            ObsaTix.Objets.ReleaseComObject(oRecordSet)
            ObsaTix.Objets.ReleaseComObject(oServiceContracts)
            Return True
        End If

        backup.ContractID = CInt(pContractID)
        backup.ContractType = oServiceContracts.ContractType
        backup.ContractLines = New Collection

        If oServiceContracts.Lines.Count > 0 Then
            For i = 0 To oServiceContracts.Lines.Count - 1
                backupLine = New structBackupLinkServiceContract_Line
                oServiceContracts.Lines.SetCurrentLine(i)
                backupLine.InternalSerialNum = oServiceContracts.Lines.InternalSerialNum
                backupLine.ManufacturerSerialNum = oServiceContracts.Lines.ManufacturerSerialNum
                backupLine.ItemCode = oServiceContracts.Lines.ItemCode
                backupLine.StartDate = oServiceContracts.Lines.StartDate
                backupLine.TerminationDate = oServiceContracts.Lines.TerminationDate
                backupLine.EndDate = oServiceContracts.Lines.EndDate
                ' Userfields is created only when the line has at least one user field, so
                ' otherwise it stays Nothing; ReLinkServiceContract checks for that.
                For Each field In oServiceContracts.Lines.UserFields.Fields
                    If backupLine.Userfields Is Nothing Then backupLine.Userfields = New Hashtable
                    backupLine.Userfields.Add(field.Name, field.Value)
                Next
                backup.ContractLines.Add(backupLine)
            Next
        Else
            AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ") : Infos : Aucune FE à délinker, le contrat sera simplement passé en type ""groupe d'articles""", 5)
        End If
        ' Added before Update and removed again if Update fails, so the contract can be unlinked
        ' again later.
        colBackupLinkServiceContract.Add(backup, pContractID.ToString)
        ' Each line gets oItemGroupsDeLink as its item group before Update.
        oServiceContracts.ContractType = SAPbobsCOM.BoContractTypes.ct_ItemGroup
        For i = 0 To oServiceContracts.Lines.Count - 1
            oServiceContracts.Lines.SetCurrentLine(i)
            oServiceContracts.Lines.ItemGroup = oItemGroupsDeLink
        Next
        oServiceContracts.Update()
        If SBOcomp.GetLastErrorCode = 0 Then
            ' After a successful Update, direct SQL blanks the serials, item and equipment ID on
            ' every line of this contract and deletes rows whose Line exceeds 1. ContractID passes
            ' through CInt before concatenation, so only a number reaches the query.
            oRecordSet.DoQuery("Update ""CTR1"" set ""ManufSN""=null, ""InternalSN""=null, ""ItemCode""=Null,""ItemName""=null,""InsID""=null WHERE ""ContractID""=" & CInt(pContractID).ToString)
            oRecordSet.DoQuery("DELETE FROM ""CTR1"" WHERE ""ContractID""=" & CInt(pContractID).ToString & " and Line>1")
            AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ") Ok", 5)
            ObsaTix.Objets.ReleaseComObject(oRecordSet)
            ObsaTix.Objets.ReleaseComObject(oServiceContracts)
            Return True
        Else
            SBOcomp.GetLastError(LastErrorNum, LastErrorString)
            colBackupLinkServiceContract.Remove(pContractID.ToString)
            LastErrorSource = "UnLinkServiceContract"
            AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ") FAILED : " & LastErrorString, 0)
            ObsaTix.Objets.ReleaseComObject(oRecordSet)
            ObsaTix.Objets.ReleaseComObject(oServiceContracts)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Restores contract pContractID from its backup entry and removes the entry once Update
    ''' succeeds; a failed Update keeps the entry for another try. Returns True without changing
    ''' anything when there is no entry, and also when the contract is no longer of item-group type,
    ''' in which case the entry stays.
    ''' </summary>
    Public Shared Function ReLinkServiceContract(ByVal pContractID As String) As Boolean
        Dim backup As New structBackupLinkServiceContract
        Dim backupLine As New structBackupLinkServiceContract_Line
        Dim oRecordSet As SAPbobsCOM.Recordset = Nothing
        Dim oServiceContracts As SAPbobsCOM.ServiceContracts = Nothing
        Dim field As SAPbobsCOM.Field

        Try

            If colBackupLinkServiceContract.Contains(pContractID.ToString) = False Then
                AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") : Ce contrat n'a pas été précédemment délinké, ou les information de délinkage ne sont plus disponibles", 5)
                Return True
            End If

            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ")", 5)
            oServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            If oServiceContracts.GetByKey(CInt(pContractID)) = False Then
                LastErrorNum = -1
                LastErrorString = "Contrat N°" & pContractID.ToString & " introuvable ou inaccessible"
                LastErrorSource = "ReLinkServiceContract"
                ObsaTix.Objets.ReleaseComObject(oRecordSet)
                ObsaTix.Objets.ReleaseComObject(oServiceContracts)
                Return False
            End If

            If oServiceContracts.ContractType <> SAPbobsCOM.BoContractTypes.ct_ItemGroup Then
                Return True
            End If

            backup = colBackupLinkServiceContract.Item(pContractID.ToString)
            oServiceContracts.ContractType = backup.ContractType

            ' Lines are reused or appended: the current line is filled if it has neither serial
            ' number, otherwise a new line is added. A line left blank by UnLinkServiceContract's
            ' SQL is therefore filled first. A backup line without serials writes nothing, so the
            ' next backup line reuses the same empty line.
            For Each backupLine In backup.ContractLines
                AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") : ItemCode=" & backupLine.ItemCode & ", Serial=" & backupLine.InternalSerialNum, 5)
                If Not (oServiceContracts.Lines.InternalSerialNum = "" AndAlso oServiceContracts.Lines.ManufacturerSerialNum = "") Then oServiceContracts.Lines.Add()
                If Not (backupLine.InternalSerialNum = "" AndAlso backupLine.ManufacturerSerialNum = "") Then
                    oServiceContracts.Lines.InternalSerialNum = backupLine.InternalSerialNum
                    oServiceContracts.Lines.ManufacturerSerialNum = backupLine.ManufacturerSerialNum
                    oServiceContracts.Lines.ItemCode = backupLine.ItemCode
                    oServiceContracts.Lines.StartDate = backupLine.StartDate
                    ' Line dates are capped at the header's. A backup line whose TerminationDate
                    ' or EndDate falls after the contract's gets the contract's date instead, so a
                    ' contract shortened while unlinked never ends up with lines that outlast it.
                    If backupLine.TerminationDate <= oServiceContracts.TerminationDate Then
                        oServiceContracts.Lines.TerminationDate = backupLine.TerminationDate
                    Else
                        oServiceContracts.Lines.TerminationDate = oServiceContracts.TerminationDate
                    End If
                    If backupLine.EndDate <= oServiceContracts.EndDate Then
                        oServiceContracts.Lines.EndDate = backupLine.EndDate
                    Else
                        oServiceContracts.Lines.EndDate = oServiceContracts.EndDate
                    End If
                    ' ItemGroup is reset to 0, replacing the oItemGroupsDeLink value written at
                    ' unlink.
                    oServiceContracts.Lines.ItemGroup = 0
                    ' Only user fields that existed at backup time and held a non-Nothing value
                    ' are written back; the others keep their current values.
                    If backupLine.Userfields IsNot Nothing Then
                        For Each field In oServiceContracts.Lines.UserFields.Fields
                            If backupLine.Userfields.ContainsKey(field.Name) Then
                                If backupLine.Userfields.Item(field.Name) IsNot Nothing Then
                                    oServiceContracts.Lines.UserFields.Fields.Item(field.Name).Value = backupLine.Userfields(field.Name)
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") : Updating", 5)
            oServiceContracts.Update()
            If SBOcomp.GetLastErrorCode = 0 Then
                ' Removed by the same string key under which UnLinkServiceContract stored it.
                colBackupLinkServiceContract.Remove(pContractID)
                AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") Ok", 4)
                ObsaTix.Objets.ReleaseComObject(oRecordSet)
                ObsaTix.Objets.ReleaseComObject(oServiceContracts)
                Return True
            Else
                SBOcomp.GetLastError(LastErrorNum, LastErrorString)
                LastErrorSource = "ReLinkServiceContract"
                ObsaTix.Objets.ReleaseComObject(oRecordSet)
                ObsaTix.Objets.ReleaseComObject(oServiceContracts)
                Return False
            End If

        Catch ex As Exception
            LastErrorNum = Err.Number
            LastErrorString = ex.Message
            LastErrorSource = "ReLinkServiceContract"
            AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") FAILED : " & ex.Message, 0)
            If oRecordSet IsNot Nothing Then ObsaTix.Objets.ReleaseComObject(oRecordSet)
            If oServiceContracts IsNot Nothing Then ObsaTix.Objets.ReleaseComObject(oServiceContracts)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlinks every contract whose lines reference equipment card pInsID and records their IDs
    ''' under pInsID. A contract that cannot be loaded sets the error fields but is skipped, and the
    ''' loop goes on, so True can come back with LastErrorNum set to -1. If one unlink fails, the
    ''' method returns False at once: earlier contracts stay unlinked with their own backups, and no
    ''' card entry is stored.
    ''' </summary>
    Public Shared Function UnLinkCustomerEquipmentCard(ByVal pInsID As Integer) As Boolean
        Dim backup As structBackupLinkCustomerEquipmentCard
        Dim oRecordSet As SAPbobsCOM.Recordset = Nothing
        Dim oServiceContracts As SAPbobsCOM.ServiceContracts = Nothing

        Try

            AddLog("SBOTools:UnLinkCustomerEquipmentCard(" & pInsID.ToString & ")", 5)
            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            backup.InsID = pInsID
            backup.colContractID = New Collection

            ' The query returns one row per CTR1 line that names the card, so a contract with two
            ' such lines comes back twice. The second Add under the same key then throws, and the
            ' Catch returns False.
            oRecordSet.DoQuery("SELECT ""ContractID"" FROM ""CTR1"" WHERE ""InsID""=" & pInsID.ToString)
            While oRecordSet.EoF = False
                If oServiceContracts.GetByKey(CInt(oRecordSet.Fields.Item(0).Value)) = False Then
                    LastErrorNum = -1
                    LastErrorString = "Contrat N°" & oRecordSet.Fields.Item(0).Value.ToString & " introuvable ou inaccessible"
                    LastErrorSource = "UnLinkCustomerEquipmentCard"
                Else
                    backup.colContractID.Add(oRecordSet.Fields.Item(0).Value, oRecordSet.Fields.Item(0).Value.ToString)
                    If Not UnLinkServiceContract(CStr(oRecordSet.Fields.Item(0).Value)) Then
                        Return False
                    End If
                End If
                oRecordSet.MoveNext()
            End While

            ' Adding a second entry for the same pInsID throws, which the Catch reports as a
            ' failure after the contracts were already unlinked.
            colBackupLinkCustomerEquipmentCard.Add(backup, pInsID.ToString)
            AddLog("SBOTools:UnLinkCustomerEquipmentCard(" & pInsID.ToString & ") Ok", 5)
            ObsaTix.Objets.ReleaseComObject(oRecordSet)
            ObsaTix.Objets.ReleaseComObject(oServiceContracts)
            Return True
        Catch ex As Exception
            LastErrorNum = Err.Number
            LastErrorString = ex.Message
            LastErrorSource = "UnLinkCustomerEquipmentCard"
            AddLog("SBOTools:UnLinkCustomerEquipmentCard(" & pInsID.ToString & ") FAILED : " & ex.Message, 0)
            If oRecordSet IsNot Nothing Then ObsaTix.Objets.ReleaseComObject(oRecordSet)
            If oServiceContracts IsNot Nothing Then ObsaTix.Objets.ReleaseComObject(oServiceContracts)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Relinks every contract stored for card pInsID and deletes that card's backup entries,
    ''' returning False if any contract failed. A failing contract shows its error in the status bar
    ''' and the loop continues. The card entry is removed anyway, while the contract's own backup
    ''' stays for a direct ReLinkServiceContract call. With no entry for pInsID, it returns True.
    ''' </summary>
    Public Shared Function ReLinkCustomerEquipmentCard(ByVal pInsID As Integer) As Boolean
        Dim backup As New structBackupLinkCustomerEquipmentCard
        Dim ContractID As Integer
        Dim i As Integer
        Dim ok As Boolean = True

        Try

            AddLog("SBOTools:ReLinkCustomerEquipmentCard(" & pInsID.ToString & ")", 5)
            ' The collection is 1-based and walked from the end, so Remove(i) only shifts entries
            ' that were already visited.
            For i = colBackupLinkCustomerEquipmentCard.Count To 1 Step -1
                backup = colBackupLinkCustomerEquipmentCard.Item(i)
                If backup.InsID = pInsID Then
                    ' Stored IDs are converted to Integer by the loop, then back to String for the
                    ' contract backup key.
                    For Each ContractID In backup.colContractID
                        If Not ReLinkServiceContract(CStr(ContractID)) Then
                            SetStatusBarMessage("IXVINOR_SBOTools : " & LastErrorSource & " : " & LastErrorString, 20, True)
                            ok = False
                        End If
                    Next
                    colBackupLinkCustomerEquipmentCard.Remove(i)
                End If
            Next
            If ok Then
                AddLog("SBOTools:ReLinkCustomerEquipmentCard(" & pInsID.ToString & ") Ok", 5)
                Return True
            Else
                AddLog("SBOTools:ReLinkCustomerEquipmentCard(" & pInsID.ToString & ") : au moins un contrat n'a pas pu être relinké", 5)
                Return False
            End If
        Catch ex As Exception
            LastErrorNum = Err.Number
            LastErrorString = ex.Message
            LastErrorSource = "ReLinkCustomerEquipmentCard"
            AddLog("SBOTools:ReLinkCustomerEquipmentCard(" & pInsID.ToString & ") FAILED : " & LastErrorString, 0)
            Return False
        End Try

    End Function
#End Region

End Class
