' Extends the partial SBOTools class with helpers for SAP Business One, working through the shared
' company connection SBOcomp. On the UI side, a data table is refilled by building its XML from
' another table's serialization, and formatted searches are bound to queries by reading and
' writing the user-query and formatted-search tables. On the DI side there are helpers that copy
' user fields, export a query to a CSV file, and look up table or property names through a mapping
' that is loaded once into DIMAP. It also sets a property by reflection and keeps a table of
' document object types and their codes. Documents are added or updated inside a transaction, then
' reloaded and compared with the values that were submitted, and changed values are written back
' before the commit.
Imports System.Reflection
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Linq.Enumerable
Imports System.Text
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Web.HttpUtility
Imports ObsaTix

Partial Public Class SBOTools

#Region "objets"
    Partial Public Class UI

        Partial Public Class DataTable
            Private datatable As SAPbouiCOM.DataTable

            ' Assume que pSrc a les Columns déjà créée avec les BoFieldsType qui vont bien
            'puis copy les rows
            Public Sub CopyFrom(pSrc As SAPbouiCOM.DataTable)
                'ds datatable XML !
                Dim xmlstr As New System.Text.StringBuilder
                ' The XML is assembled in a StringBuilder and loaded in one call at the end, so
                ' nothing reaches the target table until the whole string is built.
                xmlstr.Append("<?xml version=""1.0"" encoding=""UTF-16"" ?>")
                ' The Uid comes from the target table, so the serialized data is bound to that
                ' table and not to the source.
                xmlstr.Append("<DataTable Uid=""" & oDataTable.UniqueID & """>")

                'récupère la source en XML
                Dim xmlDoc As New System.Xml.XmlDocument
                ' The source is serialized and cleaned before parsing, because the Columns and
                ' Rows blocks are pulled out of this document by XPath below.
                xmlDoc.InnerXml = ObsaTix.Objets.StrCleanInnerXML(pSrc.SerializeAsXML())

                'Ecrire le bloc <Columns> 
                If SpecificColFormat.Count = 0 Then
                    ' With no column overrides, the source Columns block is copied as it is, so
                    ' every column keeps the type and length it has in the source.
                    xmlstr.Append("<Columns>")
                    xmlstr.Append(xmlDoc.SelectSingleNode("//DataTable/Columns").InnerXml)
                    xmlstr.Append("</Columns><Rows>") 'Appeneds start of Rows collection 
                Else
                    ' With overrides, each Column element is rebuilt one by one so that its Type
                    ' can be replaced.
                    xmlstr.Append("<Columns>")
                    For col As Integer = 0 To pSrc.Columns.Count - 1
                        Dim ic As SAPbouiCOM.DataColumn = pSrc.Columns.Item(col)

                        ' Columns whose name is not a key in SpecificColFormat keep the source
                        ' type, written as the integer value of the enum.
                        If Not SpecificColFormat.ContainsKey(ic.Name) Then
                            xmlstr.Append("<Column Uid=""" & ObsaTix.Objets.StrCleanXML(ic.Name) & """ Type=""" & CInt(ic.Type).ToString & """ MaxLength=""" & ic.MaxLength.ToString & """/>") 'Appends each Column 
                        Else
                            ' Only the Type comes from SpecificColFormat; the name and MaxLength
                            ' still come from the source column, so an overridden column with
                            ' MaxLength 10 is still written with MaxLength 10.
                            xmlstr.Append("<Column Uid=""" & ObsaTix.Objets.StrCleanXML(ic.Name) & """ Type=""" & CInt(SpecificColFormat(ic.Name)).ToString & """ MaxLength=""" & ic.MaxLength.ToString & """/>") 'Appends each Column 
                        End If
                        ic = Nothing
                    Next
                    xmlstr.Append("</Columns><Rows>") 'Appeneds start of Rows collection 
                End If
                ' Rows are copied as raw XML in both branches, so each cell must still fit the
                ' declared column type once it has been overridden.
                xmlstr.Append(xmlDoc.SelectSingleNode("//DataTable/Rows").InnerXml)
                xmlstr.Append("</Rows></DataTable>")

                ' The apostrophe entity is turned back into a plain quote before loading, and
                ' dxs_All loads both columns and rows from the string.
                oDataTable.LoadSerializedXML(BoDataTableXmlSelect.dxs_All, xmlstr.ToString.Replace("&apos;", "'"))
            End Sub

        End Class

        ''' <summary>
        ''' Holds shared helpers that bind saved user queries to form items as formatted searches.
        ''' </summary>
        Public Class UserQueries

            ''' <summary>
            ''' Vérifie si la query indiquée en paramètres existe, la créée ou la met à jour, au besoin.
            '''  retourne 0 si tout se passe bien, une valeur négative en cas d'erreur
            ''' </summary>
            ''' <param name="CatName"></param>
            ''' <param name="QueryName"></param>
            ''' <param name="Query"></param>
            ''' <param name="Form"></param>
            ''' <param name="Item"></param>
            ''' <param name="Col"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Shared Function CheckFormatedSearch(ByVal CatName As String, ByVal QueryName As String, ByVal Query As String, Optional ByVal Form As String = Nothing, Optional ByVal Item As String = Nothing, Optional ByVal Col As String = "-1", Optional ByVal OnUpdatedItem As String = Nothing, Optional ByVal OverwriteQuery As Boolean = False) As Integer
                ' All arguments are passed unchanged to SBOTools.CheckFormatedSearch, and its
                ' return value is returned as is.
                Return SBOTools.CheckFormatedSearch(CatName, QueryName, Query, Form, Item, Col, OnUpdatedItem, OverwriteQuery)
            End Function

            ''' <summary>
            ''' Returns -1 when the query name is unknown or when the Add or Update of the formatted
            ''' search fails, and 0 otherwise, including when Form or Item is Nothing and nothing is
            ''' assigned.
            ''' </summary>
            Public Shared Function AssignFormatedSearch(ByVal QueryName As String, ByVal Form As String, ByVal Item As String, Optional ByVal Col As String = "-1", Optional ByVal OnUpdatedItem As String = Nothing) As Integer
                Dim FrmtSearch As SAPbobsCOM.FormattedSearches
                Dim oRecSet As SAPbobsCOM.Recordset
                Dim lngRetCode As Integer

                oRecSet = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                ' The query's internal key is found by its name in OUQR; only the first matching
                ' row is read.
                oRecSet.DoQuery("SELECT IntrnalKey FROM OUQR WHERE QName='" & Objets.StrClean(QueryName) & "'")
                If oRecSet.EoF Then
                    ObsaTix.Objets.ReleaseComObject(oRecSet)
                    Return -1
                End If

                ' This key is what the formatted search later points to through QueryID.
                Dim idQuery As Integer = oRecSet.Fields.Item("IntrnalKey").Value

                ' Both Form and Item are tested, since And does not short-circuit; if either is
                ' Nothing, the block is skipped and the method still returns 0.
                If Form IsNot Nothing And Item IsNot Nothing Then
                    'recherche du frmid en cas d'udo
                    If Form.StartsWith("@") Then
                        ' For a user table, the name after the "@" is looked up in OUTB to compute
                        ' a form ID.
                        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                        ' The form ID is 11000 plus the table number, returned as text; a table
                        ' number of 5 gives "11005".
                        rs.DoQuery("SELECT CAST(11000+TblNum AS VARCHAR(5)) AS FormID FROM OUTB WHERE TableName='" & Objets.StrClean(Form.Substring(1), False) & "'")
                        If rs.EoF Then Throw New Exception("Impossible d'affecter la requête " & QueryName & " à la table " & Form & " : Table utilisateur inexistante")
                        ' For a user table, the caller's Item becomes the column ID, and the item
                        ' ID is set to the fixed value "3".
                        Form = rs.Fields.Item(0).Value
                        Col = Item
                        Item = "3"
                    End If

                    ' An empty formatted-search object is created; it is filled from an existing
                    ' row only when one is found.
                    FrmtSearch = SBOcomp.GetBusinessObject(BoObjectTypes.oFormattedSearches)
                    ' Any existing assignment for the same form, item and column is looked up in
                    ' CSHS.
                    oRecSet.DoQuery("SELECT IndexID FROM CSHS WHERE FormID='" & Objets.StrClean(Form) & "' AND ItemID='" & Objets.StrClean(Item) & "' AND Colid='" & Objets.StrClean(Col) & "'")

                    ' When an existing row is found, it is loaded so that the properties below
                    ' overwrite it instead of making a second assignment.
                    If Not oRecSet.EoF Then
                        FrmtSearch.GetByKey(oRecSet.Fields.Item("IndexID").Value)
                    End If

                    ' Every assignment made here runs a query; the query found above is linked
                    ' through QueryID.
                    FrmtSearch.Action = BoFormattedSearchActionEnum.bofsaQuery
                    FrmtSearch.FormID = Form
                    FrmtSearch.ItemID = Item
                    ' ColumnID is set only when Col is not Nothing; Col defaults to "-1".
                    If Col IsNot Nothing Then FrmtSearch.ColumnID = Col
                    FrmtSearch.QueryID = idQuery
                    If OnUpdatedItem IsNot Nothing Then
                        ' ByField is tYES only when Col is Nothing, so with the default Col of
                        ' "-1" it is tNO; the search always refreshes when FieldID changes.
                        FrmtSearch.ByField = IIf(Col Is Nothing, SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
                        FrmtSearch.Refresh = SAPbobsCOM.BoYesNoEnum.tYES
                        FrmtSearch.FieldID = OnUpdatedItem
                    End If

                    ' oRecSet still holds the CSHS lookup, since no other query has run since
                    ' then, so EoF chooses Add for a new assignment and Update for an existing
                    ' one.
                    If oRecSet.EoF Then lngRetCode = FrmtSearch.Add() Else lngRetCode = FrmtSearch.Update()

                    ' On failure the SBO error code is dropped, and the caller gets only -1.
                    If lngRetCode <> 0 Then
                        ObsaTix.Objets.ReleaseComObject(FrmtSearch)
                        ObsaTix.Objets.ReleaseComObject(oRecSet)
                        Return -1
                    End If

                    ObsaTix.Objets.ReleaseComObject(FrmtSearch)
                End If
                ' The recordset is released on both success paths, whether or not an assignment
                ' was made.
                ObsaTix.Objets.ReleaseComObject(oRecSet)
                Return 0
            End Function

            ''' <summary>
            ''' Returns the name of the query bound to a form item and column.
            ''' </summary>
            Public Shared Function GetAssignedFormatedSearchName(ByVal Form As String, ByVal Item As String, Optional ByVal Col As String = "-1") As String
                ' The LEFT JOIN keeps assignments whose query key has no matching row in OUQR, in
                ' which case QName is null.
                Dim sSql As String = "SELECT QName FROM CSHS LEFT JOIN OUQR ON OUQR.IntrnalKey=CSHS.QueryId WHERE FormID='" & Objets.StrClean(Form) & "' AND ItemID='" & Objets.StrClean(Item) & "' AND Colid='" & Objets.StrClean(Col) & "'"
                Return GetSelect(sSql)
            End Function

        End Class

    End Class

#End Region

    Partial Public Class DI

        ''' <summary>
        ''' Filled on the first call to InitDIMAP and then shared by every lookup below.
        ''' </summary>
        Public Shared DIMAP As DIPropertyDBFieldNameMapping = Nothing

        ''' <summary>
        ''' Copies user-field values from one business object to another, matching the fields by
        ''' name.
        ''' </summary>
        Public Shared Sub UserFieldsCopy(ByRef pSrcObject As Object, ByRef pDstObject As Object, Optional ByVal pOnlyFieldWithDefaultValue As Boolean = True)
            Dim dstFields As SAPbobsCOM.Fields
            Dim srcFields As SAPbobsCOM.Fields = pSrcObject.UserFields.Fields
            dstFields = pDstObject.UserFields.Fields

            For i As Integer = 0 To srcFields.Count - 1
                ' By default, only fields that have a non-empty default value are copied; passing
                ' False copies every user field.
                If Objets.GetStr(srcFields.Item(i).DefaultValue, False) <> "" OrElse Not pOnlyFieldWithDefaultValue Then
                    ' Null source values are skipped, so the destination keeps its own value for
                    ' those fields.
                    If srcFields.Item(i).IsNull() = SAPbobsCOM.BoYesNoEnum.tNO Then
                        ' The destination field is found by the source field's name, so both
                        ' objects must define a user field with that name.
                        dstFields.Item(srcFields.Item(i).Name).Value = srcFields.Item(i).Value
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Runs a query and writes its result to a file with the given separator, encoding and
        ''' append mode, optionally with a header row of field names.
        ''' </summary>
        Public Shared Sub ReqToCSVfile(ByVal pReqSQL As String, ByVal pFileName As String, Optional ByVal pAppend As Boolean = False, Optional ByVal pSeparator As String = ";", Optional ByVal pEncoding As System.Text.Encoding = Nothing, Optional ByVal pIncludeFieldName As Boolean = False)
            Dim dt As System.Data.DataTable
            Dim oRecSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRecSet.DoQuery(pReqSQL)
            ' The recordset is converted to a System.Data.DataTable first, so the COM recordset
            ' can be released before the file is written.
            dt = RecordsetToDatatable(oRecSet)
            ObsaTix.Objets.ReleaseComObject(oRecSet)
            Objets.WriteDataTableInFile(dt, pFileName, pSeparator, pIncludeFieldName, pEncoding, pAppend)
        End Sub

        ''' <summary>
        ''' Builds the mapping on the first call only; later calls reuse the same instance.
        ''' </summary>
        Public Shared Sub InitDIMAP()
            If DIMAP Is Nothing Then
                ' The mapping is read from DIMAP.o1dimap in the application folder.
                DIMAP = New DIPropertyDBFieldNameMapping(Objets.AppPath(True) & "DIMAP.o1dimap")
            End If
        End Sub

        ''' <summary>
        ''' This and the lookups that follow call InitDIMAP first, so they can be used without any
        ''' explicit setup.
        ''' </summary>
        Public Shared Function GetTableName(ByVal pDIObjectName As String) As Object
            InitDIMAP()
            Return DIMAP.GetTableName(pDIObjectName)
        End Function

        Public Shared Function GetTableNameFromObjectID(ByVal pObjectID As Integer) As String
            InitDIMAP()
            Return DIMAP.GetTableNameFromObjectID(pObjectID)
        End Function

        Public Shared Function GetDIObjectName(ByVal pTableName As String) As Object
            InitDIMAP()
            Return DIMAP.GetDIObjectName(pTableName)
        End Function

        Public Shared Function GetDBFieldName(ByVal pDIObjectName As String, ByVal pDIPropertyName As String) As String
            InitDIMAP()
            Return DIMAP.GetDBFieldName(pDIObjectName, pDIPropertyName)
        End Function

        Public Shared Function GetDIPropertyName(ByVal pTableName As String, ByVal pFieldName As String) As String
            InitDIMAP()
            Return DIMAP.GetDIPropertyName(pTableName, pFieldName)
        End Function

        ''' <summary>
        ''' Sets a field on a business object from a name and a value given as text; returns True
        ''' when the value changed and was written, and False when it was already equal.
        ''' </summary>
        Public Shared Function SetValueThroughReflector(ByRef pObject As Object, ByVal pfieldName As String, ByVal pFieldValue As Object, ByVal pTypeObjSBO As String) As Object
            Using bom As New BusinessObjectManager(Nothing)
                ' The bridge object converts between enum values and the valid values stored in
                ' the database.
                Dim bridge As SAPbobsCOM.SBObob = bom.GetBusinessObject(BoObjectTypes.BoBridge)
                ' The interface type is found by adding "I" in front of the type name given in
                ' pTypeObjSBO, searched case-insensitively in Interop.SAPbobsCOM.
                Dim objType As Type = Type.GetType("SAPbobsCOM." & pTypeObjSBO & ",Interop.SAPbobsCOM", False, True).GetInterface("I" & pTypeObjSBO)
                ' The result stays False unless the new value differs from the current one.
                SetValueThroughReflector = False

                ' Names starting with "U_" are treated as user fields and set through UserFields;
                ' any other name is treated as a standard property found by reflection.
                If Not pfieldName.StartsWith("U_") Then
                    Dim prop As PropertyInfo
                    Try
                        prop = objType.GetProperty(pfieldName)
                    Catch ex As Exception
                        Throw New Exception("Propriété " & pfieldName & " introuvable dans l'objet de type " & pTypeObjSBO)
                    End Try
                    If prop Is Nothing Then
                        Throw New Exception("Propriété " & pfieldName & " introuvable dans l'objet de type " & pTypeObjSBO)
                    End If
                    If Not prop.CanWrite Then
                        Throw New Exception("Propriété " & pfieldName & " non modifiable")
                    End If

                    ' When the property cannot be read, the old value is taken as an empty string,
                    ' so the new value is compared against "".
                    Dim oldValue As Object = ""
                    If prop.CanRead Then
                        oldValue = prop.GetValue(pObject, Nothing)
                    End If

                    Dim propType As Type = prop.PropertyType
                    ' Properties whose type name starts with SAPbobsCOM.Bo or ends with Enum are
                    ' treated as enums, and the incoming text must be turned into an enum value.
                    If prop.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") OrElse prop.PropertyType.ToString.EndsWith("Enum") Then
                        Try
                            ' If the text matches an enum member name, ignoring case, it is first
                            ' replaced by that member's valid value, so both member names and
                            ' valid values are accepted; errors in this step are ignored.
                            For i As Integer = 0 To [Enum].GetNames(propType).Length - 1
                                If [Enum].GetNames(propType)(i).ToUpper = pFieldValue.ToUpper Then
                                    Dim enumValue As Integer = CInt([Enum].Parse(propType, CStr(pFieldValue), True))
                                    pFieldValue = bridge.ConvertEnumValueToValidValue(propType.ToString, enumValue)
                                    Exit For
                                End If
                            Next
                        Catch ex As Exception
                        End Try
                        ' The valid value, uppercased and trimmed, is then turned into the enum
                        ' value, using the type name without its namespace.
                        pFieldValue = bridge.ConvertValidValueToEnumValue(propType.ToString.Replace("SAPbobsCOM.", ""), CStr(pFieldValue.ToUpper.Trim))
                    End If

                    ' Numeric text is converted to match the property type: any floating-point or
                    ' decimal type becomes Double, and any integer type goes through CInt.
                    Select Case propType.ToString
                        Case "System.Decimal", "System.Single", "System.Double"
                            pFieldValue = CDbl(pFieldValue)
                        Case "System.Int32", "System.Int16", "System.Int64"
                            pFieldValue = CInt(pFieldValue)
                    End Select

                    ' The comparison is late-bound, so the text "5" and the integer 5 can compare
                    ' as equal; the property is written only when the values differ.
                    If oldValue <> pFieldValue Then
                        SetValueThroughReflector = True
                        AddLog("SetValueThroughReflector : " & pTypeObjSBO & "." & pfieldName & "=" & pFieldValue.ToString, enumSBOLogType.sbolVERBOSE)
                        prop.SetValue(pObject, pFieldValue, Nothing)
                    Else
                        AddLog("SetValueThroughReflector : " & pTypeObjSBO & "." & pfieldName & " inchangé", enumSBOLogType.sbolVERBOSE)
                    End If
                Else
                    Dim userField As SAPbobsCOM.Field
                    Try
                        ' Any error while looking up the user field is reported as a missing field
                        ' on the object type.
                        userField = pObject.UserFields.Fields.Item(pfieldName)
                    Catch ex As Exception
                        Throw New Exception("ZU " & pfieldName & " introuvable dans l'objet de type " & pTypeObjSBO)
                    End Try

                    ' The old value is read before any conversion, so the comparison below uses
                    ' the stored value.
                    Dim oldUFValue As Object = userField.Value
                    ' Only float user fields are converted here; the values of other types are
                    ' compared and written as they were passed.
                    If userField.Type = SAPbobsCOM.BoFieldTypes.db_Float Then
                        pFieldValue = CDbl(pFieldValue)
                    End If

                    ' As for standard properties, the user field is written and logged only when
                    ' its value changes.
                    If oldUFValue <> pFieldValue Then
                        SetValueThroughReflector = True
                        AddLog("SetValueThroughReflector : " & pTypeObjSBO & "." & pfieldName & "=" & pFieldValue.ToString, enumSBOLogType.sbolVERBOSE)
                        userField.Value = pFieldValue
                    Else
                        AddLog("SetValueThroughReflector : " & pTypeObjSBO & "." & pfieldName & " inchangé", enumSBOLogType.sbolVERBOSE)
                    End If
                End If
            End Using
        End Function

        Partial Public Class Documents
            ''' <summary>
            ''' Maps document object types to three-letter codes; it is filled on first read through
            ''' ObjTypeTable.
            ''' </summary>
            Private Shared _ObjTypeTable As New Dictionary(Of Integer, String)
            Private Shared ReadOnly Property ObjTypeTable As Dictionary(Of Integer, String)
                Get
                    ' The table is filled only while it is empty, so the fifteen entries are added
                    ' once.
                    If _ObjTypeTable.Count = 0 Then
                        _ObjTypeTable.Add(BoObjectTypes.oQuotations, "QUT")
                        _ObjTypeTable.Add(BoObjectTypes.oOrders, "RDR")
                        _ObjTypeTable.Add(BoObjectTypes.oDeliveryNotes, "DLN")
                        _ObjTypeTable.Add(BoObjectTypes.oInvoices, "INV")
                        _ObjTypeTable.Add(BoObjectTypes.oReturns, "RDN")
                        _ObjTypeTable.Add(BoObjectTypes.oCreditNotes, "RIN")

                        _ObjTypeTable.Add(BoObjectTypes.oPurchaseQuotations, "PQT")
                        _ObjTypeTable.Add(BoObjectTypes.oPurchaseOrders, "POR")
                        _ObjTypeTable.Add(BoObjectTypes.oPurchaseDeliveryNotes, "PDN")
                        _ObjTypeTable.Add(BoObjectTypes.oPurchaseInvoices, "PCH")
                        _ObjTypeTable.Add(BoObjectTypes.oPurchaseReturns, "RPD")
                        _ObjTypeTable.Add(BoObjectTypes.oPurchaseCreditNotes, "RPC")

                        _ObjTypeTable.Add(BoObjectTypes.oInventoryGenExit, "IGE")
                        _ObjTypeTable.Add(BoObjectTypes.oInventoryGenEntry, "IGN")

                        _ObjTypeTable.Add(BoObjectTypes.oDrafts, "DRF")
                    End If

                    Return _ObjTypeTable

                End Get
            End Property

            Public Shared Function ObjectTypeToTableName(pObjType As BoObjectTypes) As String
                ' An object type that is not in the table throws KeyNotFoundException from the
                ' dictionary.
                Return ObjTypeTable.Item(pObjType)
            End Function

            ''' <summary>
            ''' Does the reverse lookup by scanning the values; the first type whose code equals
            ''' pTableName is returned.
            ''' </summary>
            Public Shared Function TableNameToObjType(pTableName) As BoObjectTypes
                ' When no code matches, -1 is returned cast to BoObjectTypes, so callers must test
                ' for it.
                Dim retour As Integer = -1
                For Each k In ObjTypeTable.Keys
                    If ObjTypeTable.Item(k) = pTableName Then
                        retour = k
                        Exit For
                    End If
                Next
                Return retour
            End Function

            ''' <summary>
            ''' Ajout du document passé en paramètre dans la main objet, déclanche une transaction
            ''' en cas de doublon (numérotation inexistante, contrôle de solde) : corrige le document et effectue une mise à jour
            ''' </summary>
            ''' <param name="pDoc"></param>
            ''' <returns>
            ''' si le doc a correctement été corrigé/ajouté/mis à jour : retourne 0
            ''' si le doc a soulevé une erreur non prise en charge ici : retourne le code erreur SBO
            ''' </returns>
            ''' <remarks></remarks>
            Public Shared Function Add(ByVal pDoc As SAPbobsCOM.Documents, Optional pDoNotUpdateSalesTree As Boolean = False) As Integer
                ' Add and Update share the same flow and differ only in the action passed to
                ' AddOrUpdate.
                Return AddOrUpdate(pDoc, enumAddOrUpdateMethode.Add, pDoNotUpdateSalesTree)
            End Function

            ''' <summary>
            ''' Mise à jour du document passé en paramètre dans la main objet, déclanche une transaction
            ''' en cas de doublon (numérotation inexistante, contrôle de solde) : corrige le document et effectue une mise à jour
            ''' </summary>
            ''' <param name="pDoc"></param>
            ''' <returns>
            ''' si le doc a correctement été corrigé/mis à jour : retourne 0
            ''' si le doc a soulevé une erreur non prise en charge ici : retourne le code erreur SBO
            ''' </returns>
            ''' <remarks></remarks>
            Public Shared Function Update(ByVal pDoc As SAPbobsCOM.Documents, Optional pDoNotUpdateSalesTree As Boolean = False) As Integer
                ' For an update, pDoc must already carry the DocEntry of the stored document.
                Return AddOrUpdate(pDoc, enumAddOrUpdateMethode.Update, pDoNotUpdateSalesTree)
            End Function
            ''' <summary>
            ''' PAS DE GESTION DES DROPSHIP !
            ''' </summary>
            ''' <param name="pDoc"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Private Shared Function AddOrUpdate(ByVal pDoc As SAPbobsCOM.Documents, ByVal pAddOrUpdate As enumAddOrUpdateMethode, Optional pDoNotUpdateSalesTree As Boolean = False) As Integer
                ' Both working copies are built from pDoc's XML; CreatedDoc keeps the values as
                ' submitted, while doc is later reloaded with what was stored.
                Dim doc As SAPbobsCOM.Documents = Nothing
                Dim CreatedDoc As SAPbobsCOM.Documents = Nothing
                Dim InTransaction As Boolean = False

                Dim ret As Integer
                Dim tmpXmlFileName As String = Environment.GetEnvironmentVariable("TEMP") & "\" & My.Application.Info.AssemblyName & "_doctmp.xml"
                Try
                    ' Any leftover temporary file from an earlier run is deleted first.
                    If My.Computer.FileSystem.FileExists(tmpXmlFileName) Then My.Computer.FileSystem.DeleteFile(tmpXmlFileName)

                    ' The export mode is set before calling GetAsXML, so both working copies are
                    ' built from XML in export/import form.
                    SBOcomp.XmlExportType = BoXmlExportTypes.xet_ExportImportMode
                    Dim prevXMLAsString As Boolean = SBOcomp.XMLAsString
                    ' XMLAsString is set so that GetAsXML returns a string that
                    ' GetBusinessObjectFromXML can parse; its previous value is put back just
                    ' after.
                    SBOcomp.XMLAsString = True

                    'Ce document de travail est inexploitable (bug sur docs contenant des dropdshpit), donc 2 copies à partir du XML d'origine
                    CreatedDoc = SBOcomp.GetBusinessObjectFromXML(Objets.StrCleanInnerXMLForDIAPI(pDoc.GetAsXML), 0)
                    ' doc is parsed from the same XML but is then refilled by GetByKey, so its
                    ' first content is only a starting shell.
                    doc = SBOcomp.GetBusinessObjectFromXML(Objets.StrCleanInnerXMLForDIAPI(pDoc.GetAsXML), 0)

                    SBOcomp.XMLAsString = prevXMLAsString

                    ' A transaction is opened only when none is active; InTransaction records that
                    ' this call owns it and will commit or roll it back.
                    If Not SBOcomp.InTransaction Then
                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : Start Transaction", enumSBOLogType.sbolDEBUG)
                        SBOcomp.StartTransaction()
                        InTransaction = True
                    Else
                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : Already in transaction", enumSBOLogType.sbolDEBUG)
                    End If

                    Dim doEntry As Integer
                    If pAddOrUpdate = enumAddOrUpdateMethode.Add Then
                        ' pDoc itself is added; the two copies are not sent.
                        ret = pDoc.Add()

                        ' The new key is read only on success; on failure doEntry stays 0.
                        If ret = 0 Then doEntry = SBOcomp.GetNewObjectKey()

                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : Add : ret=" & ret.ToString & ", DocEntry=" & doEntry.ToString, enumSBOLogType.sbolDEBUG)
                    Else
                        ' For an update, the key is read before Update is called.
                        doEntry = pDoc.DocEntry
                        ret = pDoc.Update()

                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : Update : ret=" & ret.ToString, enumSBOLogType.sbolDEBUG)
                    End If

                    ' A non-zero SBO error code is returned as is; the line restoration and the
                    ' commit below are skipped, and a transaction opened here is rolled back.
                    If ret <> 0 Then
                        If InTransaction Then SBOcomp.EndTransaction(BoWfTransOpt.wf_RollBack)
                        Return ret
                    End If

                    ' The stored document is reloaded so that its values can be compared with
                    ' those submitted.
                    doc.GetByKey(doEntry)
                    Dim hasBeenCorrected As Boolean = False

                    'si le doc source possède + de lignes que le doc DI
                    If doc.Lines.Count = CreatedDoc.Lines.Count Then
                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : Not CorrigeDocFromSource", enumSBOLogType.sbolDEBUG)
                        ' When the line counts match, lines are paired by index, and five values
                        ' are copied back when they differ.
                        For i As Integer = 0 To CreatedDoc.Lines.Count - 1

                            Dim oline As SAPbobsCOM.Document_Lines = CreatedDoc.Lines
                            oline.SetCurrentLine(i)

                            ' The submitted line values are read first, before moving to the same
                            ' line in the stored document.
                            Dim oTargetLineUnitPrice As Double = oline.UnitPrice
                            Dim oTargetLineLineTotal As Double = oline.LineTotal
                            Dim oTargetLinePrice As Double = oline.Price
                            Dim oTargetLineDiscountPercent As Double = oline.DiscountPercent
                            Dim oTargetLineWeight1 As Double = oline.Weight1

                            oline = Nothing

                            Dim oSourceLine As SAPbobsCOM.Document_Lines = doc.Lines
                            oSourceLine.SetCurrentLine(i)

                            ' A submitted value of zero is never copied back; for example, a
                            ' submitted UnitPrice of 12.5 against a stored 12.0 sets the stored
                            ' line to 12.5, while a submitted 0 leaves the stored value as it is.
                            If oTargetLineUnitPrice <> 0 AndAlso oTargetLineUnitPrice <> oSourceLine.UnitPrice Then
                                hasBeenCorrected = True
                                oSourceLine.UnitPrice = oTargetLineUnitPrice
                            End If

                            If oTargetLineLineTotal <> 0 AndAlso oTargetLineLineTotal <> oSourceLine.LineTotal Then
                                hasBeenCorrected = True
                                oSourceLine.LineTotal = oTargetLineLineTotal
                            End If

                            If oTargetLinePrice <> 0 AndAlso oTargetLinePrice <> oSourceLine.Price Then
                                hasBeenCorrected = True
                                oSourceLine.Price = oTargetLinePrice
                            End If

                            If oTargetLineDiscountPercent <> 0 AndAlso oTargetLineDiscountPercent <> oSourceLine.DiscountPercent Then
                                hasBeenCorrected = True
                                oSourceLine.DiscountPercent = oTargetLineDiscountPercent
                            End If

                            If oTargetLineWeight1 <> 0 AndAlso oTargetLineWeight1 <> oSourceLine.Weight1 Then
                                hasBeenCorrected = True
                                oSourceLine.Weight1 = oTargetLineWeight1
                            End If

                            oSourceLine = Nothing
                        Next
                    Else
                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : CorrigeDocFromSource", enumSBOLogType.sbolDEBUG)
                        ' When the line counts differ, correcting the document is left to
                        ' CorrigeDocFromSource, which reports whether anything changed.
                        hasBeenCorrected = CorrigeDocFromSource(CreatedDoc, doc, pDoNotUpdateSalesTree)
                    End If
                    AddLog(My.Application.Info.ProductName & " : AddOrUpdate : HasBeenCorrected : " & hasBeenCorrected.ToString, enumSBOLogType.sbolDEBUG)

                    If hasBeenCorrected Then
                        ' The stored document is updated only when at least one value was changed.
                        ret = doc.Update()
                        If ret <> 0 Then
                            ' The refused document is kept where the folder can be written; the
                            ' error code is returned either way.
                            Try : doc.SaveXML("c:\errdoc.xml") : Catch : End Try
                            If InTransaction Then SBOcomp.EndTransaction(BoWfTransOpt.wf_RollBack)
                            Return ret
                        End If
                    End If

                    ' Only a transaction opened by this call is committed; when the caller owns
                    ' the transaction, committing is left to the caller.
                    If InTransaction Then
                        SBOcomp.EndTransaction(BoWfTransOpt.wf_Commit)
                    End If
                    Return ret

                Catch ex As Exception
                    ' Any exception rolls back the open transaction, including one opened by the
                    ' caller, and is then re-thrown.
                    If SBOcomp.InTransaction Then SBOcomp.EndTransaction(BoWfTransOpt.wf_RollBack)
                    ' The exception is re-thrown with its original stack after the rollback.
                    Throw
                Finally
                    ' The two working copies are released on every path.
                    If CreatedDoc IsNot Nothing Then ObsaTix.Objets.ReleaseComObject(CreatedDoc)
                    ' Releasing the copies here does not affect pDoc, which is still owned by the
                    ' caller.
                    If doc IsNot Nothing Then ObsaTix.Objets.ReleaseComObject(doc)
                End Try
            End Function

        End Class

    End Class
End Class
