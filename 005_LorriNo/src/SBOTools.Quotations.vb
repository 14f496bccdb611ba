' Copies or edits quotations through the SAPbobsCOM DI API, and also resets the service-contract
' numbering and saves form window geometry. A quotation is loaded by DocEntry, exported to XML,
' stripped of keys and header fields, edited, read into a fresh Documents object and added as a
' new quotation. The DocNum overloads look up the DocEntry, call the DocEntry version, then turn
' the new DocEntry back into a DocNum. Every method reports failure by returning an empty string
' or False and setting the shared LastErrorNum, LastErrorString and LastErrorSource. The export
' settings on SBOcomp must be set before GetAsXML and ReadXml.
Imports System.Xml
Imports ObsaTix

Partial Public Class SBOTools

#Region "Superupdate & duplicate of some marketing documents"
    ''' <summary>
    ''' Returns the DocEntry of the resulting quotation, or an empty string on failure. It returns
    ''' the same DocEntry when the quotation was edited in place and a new DocEntry when a copy was
    ''' added. A pShipTo of "&lt;N/A&gt;" means no ship-to was given, and an empty pUDFname or
    ''' pUDF2name means that user field is left alone.
    ''' </summary>
    Public Shared Function QuotationSuperUpdate(ByVal pDocEntry As String, ByVal pNewCardCode As String, pKeepSalesPerson As Boolean, pKeepPaymentMethod As Boolean, Optional pShipTo As String = "<N/A>", Optional pUDFname As String = "", Optional pUDFvalue As String = "", Optional ByVal pNewSouche As Integer = -1, Optional ByVal pInitDate As Boolean = False, Optional ByVal pForceNouveauDevis As Boolean = False, Optional pUDF2name As String = "", Optional pUDF2value As String = "") As String
        Dim oldQuot, newQuot As SAPbobsCOM.Documents
        Dim xmlDoc As New XmlDocument
        Dim line, tmp As XmlNode
        Dim sameCardCode As Boolean
        ' Written before any work so that every failure path below reports this call and its
        ' arguments.
        LastErrorSource = "QuotationSuperUpdate(" & pDocEntry & "," & pNewCardCode & "," & pShipTo & "," & pUDFname & "," & pUDFvalue & "," & pNewSouche.ToString & ")"
        oldQuot = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        newQuot = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        If Not oldQuot.GetByKey(pDocEntry) Then
            LastErrorNum = 0
            LastErrorString = "Devis " & pDocEntry & " inaccessible."
            ObsaTix.Objets.ReleaseComObject(oldQuot)
            ObsaTix.Objets.ReleaseComObject(newQuot)
            Return ""
        End If
        ' Decides below whether the customer-specific header fields must be dropped from the copy.
        sameCardCode = (oldQuot.CardCode = pNewCardCode)
        ' quick mode if not create a new egaly devis (keep same customer or do not use super udpate with a different num serie
        If Not pForceNouveauDevis AndAlso sameCardCode AndAlso (pNewSouche = -1 OrElse pNewSouche = oldQuot.Series) Then
            'changed customer for same souche -> only update document ship to code head and line
            If pInitDate Then
                oldQuot.DocDate = Now
                oldQuot.DocDueDate = Now
                oldQuot.TaxDate = Now
            End If
            ' Update is called only when at least one field was changed. Otherwise the original
            ' DocEntry comes back without a write.
            If pShipTo <> "<N/A>" OrElse pInitDate OrElse pUDFname <> "" OrElse pUDF2name <> "" Then
                If pShipTo <> "<N/A>" Then oldQuot.ShipToCode = pShipTo
                If pUDFname <> "" Then oldQuot.UserFields.Fields.Item(pUDFname).Value = pUDFvalue
                If pUDF2name <> "" Then oldQuot.UserFields.Fields.Item(pUDF2name).Value = pUDF2value
                If oldQuot.Update <> 0 Then
                    SBOcomp.GetLastError(LastErrorNum, LastErrorString)
                    ObsaTix.Objets.ReleaseComObject(oldQuot)
                    ObsaTix.Objets.ReleaseComObject(newQuot)
                    Return ""
                End If
            End If
            ObsaTix.Objets.ReleaseComObject(oldQuot)
            ObsaTix.Objets.ReleaseComObject(newQuot)
            Return pDocEntry
        End If

        ' These settings decide the format of the string GetAsXML returns, so they must come
        ' before the export.
        SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
        SBOcomp.XMLAsString = True
        xmlDoc.InnerXml = StrCleanInnerXML(oldQuot.GetAsXML)
        XMLRemoveReadOnly(xmlDoc, "Documents", "/BOM/BO")
        ' The path "//row" picks the first row in document order, which is the header row. Each of
        ' these three nodes must exist there, because RemoveChild gets the node without a check.
        xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//DocumentSubType"))
        xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//WareHouseUpdateType"))
        xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//NumberOfInstallments"))

        ' A path starting with "//" searches the whole document even when it is called on a node,
        ' so this sets the first Series element found.
        If pNewSouche <> -1 Then xmlDoc.SelectSingleNode("//row").SelectSingleNode("//Series").InnerText = pNewSouche.ToString

        ' With a new customer, the name, addresses, pay-to and contact taken from the old customer
        ' are dropped. The sales person and payment method are dropped only when the matching keep
        ' flag is False.
        If Not sameCardCode Then
            xmlDoc.SelectSingleNode("//row").SelectSingleNode("//CardCode").InnerText = pNewCardCode
            If xmlDoc.SelectSingleNode("//CardName") IsNot Nothing Then xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//CardName"))
            If xmlDoc.SelectSingleNode("//Address") IsNot Nothing Then xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//Address"))
            If xmlDoc.SelectSingleNode("//Address2") IsNot Nothing Then xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//Address2"))
            If xmlDoc.SelectSingleNode("//PayToCode") IsNot Nothing Then xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//PayToCode"))
            If xmlDoc.SelectSingleNode("//ContactPersonCode") IsNot Nothing Then xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//ContactPersonCode"))
            If Not pKeepSalesPerson AndAlso xmlDoc.SelectSingleNode("//SalesPersonCode") IsNot Nothing Then xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//SalesPersonCode"))
            If Not pKeepPaymentMethod AndAlso xmlDoc.SelectSingleNode("//PaymentMethod") IsNot Nothing Then xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//PaymentMethod"))
        End If

        ' has the document a manual num ? if yes, let sbo handle the doc num
        If xmlDoc.SelectSingleNode("//row").SelectSingleNode("//HandWritten").InnerText = "tNO" Then xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//DocNum"))


        ' With no ship-to given, a new customer gets its header ship-to removed and every ship-to
        ' on the lines blanked. The same customer keeps the ship-to codes it already had.
        If pShipTo = "<N/A>" Then
            If Not sameCardCode Then
                xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//ShipToCode"))
                ' The "//ShipToCode" path is absolute, so it matches every ShipToCode left in the
                ' document. The row it starts from only has to exist.
                For Each line In xmlDoc.SelectSingleNode("/BOM/BO/Document_Lines/row").SelectNodes("//ShipToCode")
                    line.InnerText = ""
                Next
            End If
        Else
            ' Sets the header ship-to, and the loop below sets the same code on every ShipToCode
            ' node in the document.
            xmlDoc.SelectSingleNode("//row").SelectSingleNode("//ShipToCode").InnerText = pShipTo
            For Each line In xmlDoc.SelectSingleNode("/BOM/BO/Document_Lines/row").SelectNodes("//ShipToCode")
                line.InnerText = pShipTo
            Next
            ' Address2 is still present only when the customer is unchanged, since the
            ' new-customer branch removed it. The text is rebuilt from the 'S' address row named
            ' pShipTo as street, block, then zip and city, separated by CR LF. For example, Street
            ' "1 Main", empty Block, ZipCode "75001" and City "Paris" give "1 Main", an empty
            ' line, then "75001 Paris".
            If xmlDoc.SelectSingleNode("//Address2") IsNot Nothing Then
                tmp = xmlDoc.SelectSingleNode("//Address2")
                tmp.InnerText = GetSelect("select isnull(Street,'')+char(13)+char(10)+isnull(Block,'')+char(13)+char(10)+isnull(ZipCode,'')+' '+isnull(city,'')from crd1 where cardcode='" & StrClean(pNewCardCode) & "' and AdresType='S' and Address='" & StrClean(pShipTo) & "'")
            End If
        End If
        'delete this unused nodes
        If xmlDoc.SelectSingleNode("//TaxExtension") IsNot Nothing Then xmlDoc.SelectSingleNode("/BOM/BO").RemoveChild(xmlDoc.SelectSingleNode("//TaxExtension"))
        ' Both extension nodes hang directly under /BOM/BO, so they are removed from there and not
        ' from the header row.
        If xmlDoc.SelectSingleNode("//AddressExtension") IsNot Nothing Then xmlDoc.SelectSingleNode("/BOM/BO").RemoveChild(xmlDoc.SelectSingleNode("//AddressExtension"))

        ' Runs on every line row in both branches, so the new quotation numbers its lines itself.
        For Each line In xmlDoc.SelectNodes("/BOM/BO/Document_Lines/row")
            'delete ref and key of lines to force sbo to handle it
            If line.SelectSingleNode("LineNum") IsNot Nothing Then line.RemoveChild(line.SelectSingleNode("LineNum"))
            If line.SelectSingleNode("LineStatus") IsNot Nothing Then line.RemoveChild(line.SelectSingleNode("LineStatus"))
        Next

        '''''''''''''''''''''''''''''''''''''''''''''
        SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
        SBOcomp.XMLAsString = True
        ' The cleaned XML is loaded into the empty quotation object, which Add below then saves as
        ' a new document.
        newQuot.Browser.ReadXml(StrCleanInnerXMLForDIAPI(xmlDoc.OuterXml), 0)

        ' User fields and dates are set after ReadXml, so they override the values copied from the
        ' old quotation.
        If pUDFname <> "" Then newQuot.UserFields.Fields.Item(pUDFname).Value = pUDFvalue
        If pUDF2name <> "" Then newQuot.UserFields.Fields.Item(pUDF2name).Value = pUDF2value
        If pInitDate Then
            newQuot.DocDate = Now
            newQuot.DocDueDate = Now
            newQuot.TaxDate = Now
        End If
        ' Add returns 0 on success, and GetNewObjectKey then gives the new DocEntry as a string.
        If newQuot.Add = 0 Then
            ObsaTix.Objets.ReleaseComObject(oldQuot)
            ObsaTix.Objets.ReleaseComObject(newQuot)
            Return SBOcomp.GetNewObjectKey()
        Else
            SBOcomp.GetLastError(LastErrorNum, LastErrorString)
            ' On failure, the XML that Add rejected is written to a fixed file, and the error is
            ' already in LastErrorNum and LastErrorString.
            xmlDoc.Save("c:\dbg_qut_xml.xml")
            ObsaTix.Objets.ReleaseComObject(oldQuot)
            ObsaTix.Objets.ReleaseComObject(newQuot)
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Works by DocNum and returns a DocNum, or an empty string on failure. When the DocEntry
    ''' version edits in place, the returned DocNum is the one passed in.
    ''' </summary>
    Public Shared Function QuotationSuperUpdate(ByVal pDocNum As Integer, ByVal pNewCardCode As String, pKeepSalesPerson As Boolean, pKeepPaymentMethod As Boolean, Optional pShipTo As String = "<N/A>", Optional pUDFname As String = "", Optional pUDFvalue As String = "", Optional ByVal pNewSouche As Integer = -1, Optional ByVal pInitDate As Boolean = False, Optional ByVal pForceNouveauDevis As Boolean = False, Optional pUDF2name As String = "", Optional pUDF2value As String = "") As String
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim docentry, res As String
        ' Uses the first DocEntry the query returns for this DocNum.
        rs.DoQuery("SELECT ""DocEntry"" FROM ""OQUT"" WHERE ""DocNum""=" & StrClean(pDocNum))
        If rs.EoF Then
            LastErrorSource = "QuotationSuperUpdate(pDocNum=" & pDocNum & ", " & pNewCardCode & ", " & pShipTo & ")"
            LastErrorString = "Devis N°" & pDocNum & " introuvable."
            LastErrorNum = -1
            ObsaTix.Objets.ReleaseComObject(rs)
            Return ""
        Else
            docentry = rs.Fields.Item("DocEntry").Value.ToString
            ' On failure the called version has already set the error fields, which is why they
            ' are left untouched on the empty result.
            res = QuotationSuperUpdate(docentry, pNewCardCode, pKeepSalesPerson, pKeepPaymentMethod, pShipTo, pUDFname, pUDFvalue, pNewSouche, pInitDate, pForceNouveauDevis, pUDF2name, pUDF2value)
            If res = "" Then
                'LastErrorString cannot be to 0 so don't touch it
                ObsaTix.Objets.ReleaseComObject(rs)
                Return ""
            Else
                ' res is a DocEntry, either the new one or the original one, so it is mapped back
                ' to its DocNum for the caller.
                rs.DoQuery("SELECT ""DocNum"" FROM ""OQUT"" WHERE ""DocEntry""=" & res)
                If rs.EoF Then
                    LastErrorSource = "QuotationSuperUpdate(pDocNum=" & pDocNum & ", " & pNewCardCode & ", " & pShipTo & ")"
                    LastErrorString = "Nouvau devis DocEntry=" & res & " introuvable."
                    LastErrorNum = -1
                    ObsaTix.Objets.ReleaseComObject(rs)
                    Return ""
                Else
                    Dim docnum As String = rs.Fields.Item("DocNum").Value
                    ObsaTix.Objets.ReleaseComObject(rs)
                    Return docnum
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Always adds a new quotation copied from pDocEntry, using the same export, strip and
    ''' re-import steps as the copy path of QuotationSuperUpdate but without changing the customer
    ''' or ship-to. Returns the new DocEntry, or an empty string.
    ''' </summary>
    Public Shared Function DuplicateClosedQuotations(ByVal pDocEntry As String, Optional ByVal pNewSouche As Integer = -1, Optional ByVal pInitDate As Boolean = False) As String
        Dim oldQuot, newQuot As SAPbobsCOM.Documents
        Dim xmlDoc As New XmlDocument
        Dim line As XmlNode
        LastErrorSource = "DuplicateClosedQuotations(" & pDocEntry & ", " & pNewSouche.ToString & ")"
        oldQuot = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        newQuot = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)

        If Not oldQuot.GetByKey(pDocEntry) Then
            LastErrorNum = 0
            LastErrorString = "Devis " & pDocEntry & " inaccessible."
            ObsaTix.Objets.ReleaseComObject(oldQuot)
            ObsaTix.Objets.ReleaseComObject(newQuot)
            Return ""
        End If

        SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
        SBOcomp.XMLAsString = True
        xmlDoc.InnerXml = StrCleanInnerXML(oldQuot.GetAsXML)
        XMLRemoveReadOnly(xmlDoc, "Documents", "/BOM/BO")
        xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//DocumentSubType"))
        xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//WareHouseUpdateType"))
        xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//NumberOfInstallments"))

        If pNewSouche <> -1 Then xmlDoc.SelectSingleNode("//row").SelectSingleNode("//Series").InnerText = pNewSouche.ToString

        ' The sales person is always dropped from the copy, so SalesPersonCode must exist in the
        ' export.
        xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//SalesPersonCode"))

        ' has the document a manual num ? if yes, let sbo handle the doc num
        If xmlDoc.SelectSingleNode("//row").SelectSingleNode("//HandWritten").InnerText = "tNO" Then xmlDoc.SelectSingleNode("//row").RemoveChild(xmlDoc.SelectSingleNode("//DocNum"))


        ' Line keys are cleared on every line row, as in QuotationSuperUpdate, before ReadXml.
        For Each line In xmlDoc.SelectNodes("/BOM/BO/Document_Lines/row")
            'delete ref and key of lines to force sbo to handle it
            If line.SelectSingleNode("LineNum") IsNot Nothing Then line.RemoveChild(line.SelectSingleNode("LineNum"))
            If line.SelectSingleNode("LineStatus") IsNot Nothing Then line.RemoveChild(line.SelectSingleNode("LineStatus"))
        Next

        '''''''''''''''''''''''''''''''''''''''''''''
        SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
        SBOcomp.XMLAsString = True
        newQuot.Browser.ReadXml(StrCleanInnerXMLForDIAPI(xmlDoc.OuterXml), 0)
        ' Dates are replaced after ReadXml so that the values copied from the old quotation are
        ' overwritten.
        If pInitDate Then
            newQuot.DocDate = Now
            newQuot.DocDueDate = Now
            newQuot.TaxDate = Now
        End If
        If newQuot.Add = 0 Then
            ' The key is read before the objects are released and then returned.
            Dim res As String = SBOcomp.GetNewObjectKey()
            ObsaTix.Objets.ReleaseComObject(oldQuot)
            ObsaTix.Objets.ReleaseComObject(newQuot)
            Return res
        Else
            SBOcomp.GetLastError(LastErrorNum, LastErrorString)
            xmlDoc.Save("c:\dbg_qut_xml.xml")
            ObsaTix.Objets.ReleaseComObject(oldQuot)
            ObsaTix.Objets.ReleaseComObject(newQuot)
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Finds the DocEntry for pDocNum, duplicates it, and maps the new DocEntry back to a DocNum.
    ''' It returns an empty string on any failure.
    ''' </summary>
    Public Shared Function DuplicateClosedQuotations(ByVal pDocNum As Integer, Optional ByVal pNewSouche As Integer = -1, Optional ByVal pInitDate As Boolean = False) As String
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim docentry, res As String
        rs.DoQuery("SELECT ""DocEntry"" FROM ""OQUT"" WHERE ""DocNum""=" & StrClean(pDocNum))
        If rs.EoF Then
            LastErrorSource = "DuplicateClosedQuotations(pDocNum=" & pDocNum & ")"
            LastErrorString = "Devis N°" & pDocNum & " introuvable."
            LastErrorNum = -1
            ObsaTix.Objets.ReleaseComObject(rs)
            Return ""
        Else
            docentry = rs.Fields.Item("DocEntry").Value.ToString
            res = DuplicateClosedQuotations(docentry, pNewSouche, pInitDate)
            If res = "" Then
                'LastErrorString cannot be equal to 0 so don't touch it
                ObsaTix.Objets.ReleaseComObject(rs)
                Return ""
            Else
                ' res is the DocEntry of the copy just added, so this query finds its DocNum.
                rs.DoQuery("SELECT ""DocNum"" FROM ""OQUT"" WHERE ""DocEntry""=" & res)
                If rs.EoF Then
                    LastErrorSource = "DuplicateClosedQuotations(pDocNum=" & pDocNum & ")"
                    LastErrorString = "Nouvau devis DocEntry=" & res & " introuvable."
                    LastErrorNum = -1
                    ObsaTix.Objets.ReleaseComObject(rs)
                    Return ""
                Else
                    Dim docnum As String = rs.Fields.Item("DocNum").Value
                    ObsaTix.Objets.ReleaseComObject(rs)
                    Return docnum
                End If
            End If
        End If
    End Function

#End Region

    ''' <summary>
    ''' Returns True after the UPDATE runs. Any exception is caught and turned into False, with the
    ''' message stored in LastErrorString.
    ''' </summary>
    Public Shared Function CorrectServiceContractNextKey() As Boolean
        Dim oRS As SAPbobsCOM.Recordset = Nothing
        Try
            oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Sets the next contract key to one above the highest ContractID. For example, a
            ' highest ContractID of 57 gives 58. With no contracts, the next key is 1.
            ' Object code 190 is the row this update targets.
            oRS.DoQuery("UPDATE ""ONNM"" SET ""AutoKey""=(SELECT COALESCE(MAX(""ContractID""),0)+1 FROM ""OCTR"") WHERE ""ObjectCode""='190'")
            ' The recordset is released on both paths. The catch block releases it only when
            ' GetBusinessObject got far enough to assign it.
            ObsaTix.Objets.ReleaseComObject(oRS)
            Return True
        Catch ex As Exception
            LastErrorNum = -1
            LastErrorSource = "CorrectServiceContractNextKey()"
            LastErrorString = "Echec à la correction du prochain numéro de contrat : " & ex.Message
            If oRS IsNot Nothing Then ObsaTix.Objets.ReleaseComObject(oRS)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves a form's state and, when useful, its position and size. Settings go to global storage
    ''' when pSaveInGlobal is True and to local storage otherwise. Keys are named after the form's
    ''' TypeEx unless pForceKeyName is given.
    ''' </summary>
    Public Shared Sub FormSaveSettings(pAppName As String, pFormUID As String, Optional pOnlyIfNotCentered As Boolean = True, Optional pSaveInGlobal As Boolean = False, Optional pForceKeyName As String = "")
        Dim unebelleforme As SAPbouiCOM.Form
        Dim desktop_W, desktop_H As Integer
        Dim centerX, centerY As Integer
        Dim isCentered As Boolean
        Dim formW, formH, clientW, clientH, formX, formY As Integer
        Dim formtype, keyname As String

        desktop_W = SBOapp.Desktop.Width
        desktop_H = SBOapp.Desktop.Height

        unebelleforme = SBOapp.Forms.Item(pFormUID)
        formtype = unebelleforme.TypeEx
        ' An empty pForceKeyName falls back to the form type, so each form type shares one set of
        ' keys.
        keyname = IIf(pForceKeyName = "", formtype, pForceKeyName)
        formW = unebelleforme.Width
        formH = unebelleforme.Height
        clientW = unebelleforme.ClientWidth
        clientH = unebelleforme.ClientHeight
        formX = unebelleforme.Left
        formY = unebelleforme.Top

        ' "/" gives a Double that is rounded on assignment to Integer, using banker's rounding.
        ' For example, a 1000-wide desktop and a 301-wide form give 349.5, which becomes 350.
        centerX = (desktop_W - formW) / 2
        centerY = (desktop_H - formH) / 2
        ' Both offsets must match exactly for the form to count as centred.
        isCentered = (formX = centerX And formY = centerY)

        ' A minimized form saves nothing, not even its state.
        If unebelleforme.State = SAPbouiCOM.BoFormStateEnum.fs_Minimized Then
            Exit Sub
        ElseIf pSaveInGlobal Then
            ' The state is always saved first. A maximized form, or a centred form when
            ' pOnlyIfNotCentered is True, then stops before the geometry is saved.
            GlobalSaveSetting(pAppName, "FormsStates", keyname, CInt(unebelleforme.State))
            If unebelleforme.State = SAPbouiCOM.BoFormStateEnum.fs_Maximized Then Exit Sub
            If pOnlyIfNotCentered AndAlso isCentered Then Exit Sub
            ' The position, outer size and client size go under keyname plus a suffix such as ".X"
            ' or ".client_W" in the FormsSettings section.
            GlobalSaveSetting(pAppName, "FormsSettings", keyname & ".X", formX)
            GlobalSaveSetting(pAppName, "FormsSettings", keyname & ".Y", formY)
            GlobalSaveSetting(pAppName, "FormsSettings", keyname & ".W", formW)
            GlobalSaveSetting(pAppName, "FormsSettings", keyname & ".H", formH)
            GlobalSaveSetting(pAppName, "FormsSettings", keyname & ".client_W", clientW)
            GlobalSaveSetting(pAppName, "FormsSettings", keyname & ".client_H", clientH)
        Else
            ' Same order and keys as the global branch, but written to local settings.
            LocalSaveSetting(pAppName, "FormsStates", keyname, CInt(unebelleforme.State))
            If unebelleforme.State = SAPbouiCOM.BoFormStateEnum.fs_Maximized Then Exit Sub
            If pOnlyIfNotCentered AndAlso isCentered Then Exit Sub
            LocalSaveSetting(pAppName, "FormsSettings", keyname & ".X", formX)
            LocalSaveSetting(pAppName, "FormsSettings", keyname & ".Y", formY)
            LocalSaveSetting(pAppName, "FormsSettings", keyname & ".W", formW)
            LocalSaveSetting(pAppName, "FormsSettings", keyname & ".H", formH)
            LocalSaveSetting(pAppName, "FormsSettings", keyname & ".client_W", clientW)
            LocalSaveSetting(pAppName, "FormsSettings", keyname & ".client_H", clientH)
        End If

    End Sub

End Class
