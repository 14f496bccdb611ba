' Holds one SAPbobsCOM.Documents record as a BOM/BO XML tree and saves it back through the DI API.
' The tree comes from a built-in empty layout, a string, a file or an existing record. Header
' fields are elements of the Documents row, written through SetProp, which converts enum and date
' values and marks each written element as relevant. The row collections built by InitSousObjets
' wrap the other sections of the same tree, so InitObjetsFromXML must run after every load. Add
' and Update run a bill-of-materials check, can strip empty leaves in a first pass, and retry with
' a second DI call when the first fails without a usable message. After a successful Update,
' VerifUpdate can re-read the record and correct addresses, quantities, prices and weights.
Imports System.Xml
Imports SAPbobsCOM
Imports ObsaTix.Objets

Partial Public Class XMLHelper
    Public Class clsDocument : Implements IDisposable
        ''' <summary>
        ''' Normal_En1_Passe sends the XML once, as built; En2_Passe_CorrectionBugSAP_NULL_VIDE
        ''' first sends a copy with empty leaf elements removed, then applies the full XML, empty
        ''' fields included, in a second call.
        ''' </summary>
        Public Enum enXmlSaveMode
            Normal_En1_Passe
            En2_Passe_CorrectionBugSAP_NULL_VIDE
        End Enum
        ''' <summary>
        ''' Read only by Add and Update; as an enum field it starts at its first member,
        ''' Normal_En1_Passe.
        ''' </summary>
        Public Property SaveMode As enXmlSaveMode
        '----------------------------------------------------------------------------------------------------
        Protected Friend XMLDoc As New XmlDocument
        ''' <summary>
        ''' Attribute put on every element written through SetProp; PropValueIsRelevant tests it,
        ''' and ToString, Add and Update remove its text before the XML is sent out.
        ''' </summary>
        Protected Friend Const RelevantAttributeName = "OPT1_VALUE_RELEVANT"
        ''' <summary>
        ''' Object type written into AdmInfo/Object and passed to every GetBusinessObject call;
        ''' DocObjectCode changes both together.
        ''' </summary>
        Public DocType As BoObjectTypes
        ''' <summary>
        ''' The header row /BOM/BO/Documents/row; header SetProp, GetProp, PropExists and RemoveProp
        ''' act on its child elements.
        ''' </summary>
        Public _DocNodes As XmlNode = Nothing
        '----------------------------------------------------------------------------------------------------
        Public UserFields As clsEnteteUserFields
        Public Lines As clsDocumentLines
        Public Expenses As clsAdditionalExpenses
        Public TaxExtension As clsTaxExtension
        Public AddressExtension As clsAddressExtension
        '----------------------------------------------------------------------------------------------------
        Friend Lines_BatchNumbers As clsGlobalBatchNumbers
        '----------------------------------------------------------------------------------------------------
        Private oDoc As SAPbobsCOM.Documents = Nothing
        ''' <summary>
        ''' Reflected to learn a header property's .NET type, which decides whether SetProp and
        ''' GetProp treat it as an enum or a date.
        ''' </summary>
        Private IDoc As Type = GetType(SAPbobsCOM.IDocuments)
        ''' <summary>
        ''' Stays -1 until GetByKey succeeds; VerifUpdate falls back to it when the XML carries no
        ''' DocEntry.
        ''' </summary>
        Private _DocEntry As Integer = -1
        '----------------------------------------------------------------------------------------------------
        Private Const _strCorrespTaxAdr As String = "StreetS=ShipToStreet, BlockS=ShipToBlock, BuildingS=ShipToBuilding, CityS=ShipToCity, ZipCodeS=ShipToZipCode, " & _
        "StateS=ShipToState, CountryS=ShipToCountry, StreetB=BillToStreet, BlockB=BillToBlock, BuildingB=BillToBuilding, " & _
        "CityB=BillToCity, ZipCodeB=BillToZipCode, StateB=BillToState, CountryB=BillToCountry"
        'Pas de problème avec StreetNoS et StreetNoB qui sont automatique équivalent à la valeur de StreetS et StreetB
        Public htCorrespTaxAdr As New Hashtable
        ''' <summary>
        ''' Reverse of htCorrespTaxAdr, address extension name to tax extension name, e.g.
        ''' ShipToStreet to StreetS. Both tables are filled by the constructor after the wrappers
        ''' are built, which still works because the wrappers hold these same Hashtable instances.
        ''' </summary>
        Public htCorrespAdrTax As New Hashtable
        '----------------------------------------------------------------------------------------------------
        Private _colCleanException As New Collection
        ''' <summary>
        ''' Builds an empty document of type pDocType with one empty header row and no lines, then
        ''' splits the pairs string into the two correspondence tables.
        ''' </summary>
        Public Sub New(ByVal pDocType As SAPbobsCOM.BoObjectTypes)
            Dim TempArr() As String
            DocType = pDocType
            ' LoadFromXMLString also runs InitObjetsFromXML, so every wrapper exists when the
            ' constructor returns.
            LoadFromXMLString("<BOM><BO><AdmInfo><Object>" & CInt(pDocType).ToString & "</Object><Version>2</Version></AdmInfo><Documents><row></row></Documents><Document_Lines></Document_Lines></BO></BOM>")
            ' Each pair such as "StreetS=ShipToStreet" gives htCorrespTaxAdr("StreetS") =
            ' "ShipToStreet" and htCorrespAdrTax("ShipToStreet") = "StreetS"; a key already
            ' present keeps its first value.
            For Each strCorresp As String In _strCorrespTaxAdr.Split(",")
                TempArr = strCorresp.Split("=")
                If Not htCorrespTaxAdr.ContainsKey(TempArr(0).Trim) Then
                    htCorrespTaxAdr.Add(TempArr(0).Trim, TempArr(1).Trim)
                End If
                If Not htCorrespAdrTax.ContainsKey(TempArr(1).Trim) Then
                    htCorrespAdrTax.Add(TempArr(1).Trim, TempArr(0).Trim)
                End If
            Next
        End Sub
        ''' <summary>
        ''' Rebinds the header row and rebuilds every wrapper on the current tree; call it after
        ''' each load.
        ''' </summary>
        Public Sub InitObjetsFromXML()
            _DocNodes = XMLDoc.SelectSingleNode("/BOM/BO/Documents/row")
            InitSousObjets()
        End Sub
        ''' <summary>
        ''' Each container element is created before its wrapper because the clsObjectWithRows
        ''' constructor resolves its XPath only once and would otherwise hold Nothing for a missing
        ''' section.
        ''' </summary>
        Private Sub InitSousObjets()
            UserFields = New clsEnteteUserFields(Me)
            If XMLDoc.SelectSingleNode("/BOM/BO/DocumentsAdditionalExpenses") Is Nothing Then
                XMLDoc.SelectSingleNode("/BOM/BO").AppendChild(XMLDoc.CreateNode(XmlNodeType.Element, "DocumentsAdditionalExpenses", ""))
            End If
            Expenses = New clsAdditionalExpenses(Me)
            If XMLDoc.SelectSingleNode("/BOM/BO/Document_LinesAdditionalExpenses") Is Nothing Then
                XMLDoc.SelectSingleNode("/BOM/BO").AppendChild(XMLDoc.CreateNode(XmlNodeType.Element, "Document_LinesAdditionalExpenses", ""))
            End If
            If XMLDoc.SelectSingleNode("/BOM/BO/BatchNumbers") Is Nothing Then
                XMLDoc.SelectSingleNode("/BOM/BO").AppendChild(XMLDoc.CreateNode(XmlNodeType.Element, "BatchNumbers", ""))
            End If
            ' Lines_BatchNumbers has to exist before Lines, whose constructor copies the
            ' reference.
            Lines_BatchNumbers = New clsGlobalBatchNumbers(Me)
            Lines = New clsDocumentLines(Me)
            If XMLDoc.SelectSingleNode("/BOM/BO/TaxExtension") Is Nothing Then
                XMLDoc.SelectSingleNode("/BOM/BO").AppendChild(XMLDoc.CreateNode(XmlNodeType.Element, "TaxExtension", ""))
            End If
            If XMLDoc.SelectSingleNode("/BOM/BO/AddressExtension") Is Nothing Then
                XMLDoc.SelectSingleNode("/BOM/BO").AppendChild(XMLDoc.CreateNode(XmlNodeType.Element, "AddressExtension", ""))
            End If
            ' The clsTaxExtension constructor also creates AddressExtension and links the two, so
            ' both are ready after this line.
            TaxExtension = New clsTaxExtension(Me)
        End Sub
        ''' <summary>
        ''' Releases the COM record kept by GetByKey, if one is held.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not oDoc Is Nothing Then
                ObsaTix.Objets.ReleaseComObject(oDoc)
                oDoc = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Writes a header field as text. A non-blank value is converted first: user fields of date
        ''' type and DateTime properties become Date2Str text, and enum properties become the member
        ''' name. The element is created if absent, and all its attributes are replaced by the
        ''' relevance mark.
        ''' </summary>
        Public Sub SetProp(ByVal pProperty As String, ByVal pVal As String, Optional ByVal pTranslateEnum As Boolean = True, Optional ByVal pReformatDate As Boolean = True)
            ' These Static locals persist per instance across calls: the bridge object for enum
            ' conversion, an empty recordset kept only for its column types, and a cache of
            ' user-field types by name.
            Static oRecordset As SAPbobsCOM.Recordset = Nothing
            Static oSBObob As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            Static htDocFieldType As Hashtable = Nothing

            Dim DateVal As Date
            Dim Xnode As XmlNode = _DocNodes.Item(pProperty)
            Dim enType As Type
            Dim DftValue As String = pVal

            ' Blank or whitespace-only values skip every conversion and are stored as given.
            If Not DftValue.Trim = "" Then
                If pProperty.StartsWith("U_") Then
                    'Date en tant que type "Date" -> on supprime le format XsdDateTime
                    If htDocFieldType Is Nothing Then htDocFieldType = New Hashtable
                    If Not htDocFieldType.ContainsKey(pProperty) Then
                        If oRecordset Is Nothing Then
                            oRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            ' WHERE 1=2 returns the column list with no rows, so
                            ' Fields.Item(pProperty).Type yields the field type without reading
                            ' data; the columns come from OQUT.
                            oRecordset.DoQuery("SELECT * FROM OQUT WHERE 1=2")
                        End If
                        htDocFieldType.Add(pProperty, oRecordset.Fields.Item(pProperty).Type)
                    End If
                    ' With pReformatDate False the text is stored untouched. A date equal to
                    ' 30/12/1899 or to New Date (Date.MinValue) becomes empty text; any other date
                    ' is rewritten through Date2Str.
                    If pReformatDate AndAlso CInt(htDocFieldType.Item(pProperty)) = SAPbobsCOM.BoFieldTypes.db_Date Then
                        DateVal = CDate(DftValue)
                        If Not (DateVal = New Date(1899, 12, 30)) AndAlso Not (CDate(DftValue) = New Date) Then
                            DftValue = Date2Str(CDate(DftValue))
                        Else
                            DftValue = ""
                        End If
                    End If
                ElseIf pTranslateEnum AndAlso IDoc.GetProperty(pProperty).PropertyType.Name.EndsWith("Enum") Then
                    ' Looks the enum type up by name in the Interop.SAPbobsCOM assembly, ignoring
                    ' case and returning Nothing instead of throwing when not found.
                    enType = Type.GetType("SAPbobsCOM." & IDoc.GetProperty(pProperty).PropertyType.Name & ",Interop.SAPbobsCOM", False, True)
                    Try
                        DftValue = System.Enum.GetName(enType, oSBObob.ConvertValidValueToEnumValue(IDoc.GetProperty(pProperty).PropertyType.Name, DftValue))
                    Catch ex As Exception
                        ' When the conversion fails the text is taken as the numeric enum value,
                        ' e.g. "1" gives the name of the member whose value is 1; the log asks
                        ' callers to send the database value instead.
                        AddLog("XMLHelper.clsDocument.SetProp(" & pProperty & "," & pVal & ") : ConvertValidValueToEnumValue a échoué, on considère que c'est une EnumValue qui a été transmise ; pour de meilleurs performance, systématiquement envoyer la valeur présente en base et non la valeur de la EnumValue. (" & ex.Message & ")", 1)
                        DftValue = System.Enum.GetName(enType, CInt(DftValue))
                    End Try
                ElseIf pReformatDate AndAlso IDoc.GetProperty(pProperty).PropertyType.Name = "DateTime" Then
                    ' Text that is not a date is tried again wrapped in # signs; if it still is
                    ' not a date, the field becomes empty.
                    If Not IsDate(DftValue) Then DftValue = "#" & DftValue & "#"
                    If IsDate(DftValue) Then
                        DateVal = CDate(DftValue)
                        If Not (DateVal = New Date(1899, 12, 30)) AndAlso Not (CDate(DftValue) = New Date) Then
                            DftValue = Date2Str(CDate(DftValue))
                        Else
                            DftValue = ""
                        End If
                    Else
                        DftValue = ""
                    End If
                End If
            End If

            If Xnode Is Nothing Then
                Xnode = XMLDoc.CreateNode(XmlNodeType.Element, pProperty, "")
                Xnode.InnerText = DftValue
                _DocNodes.AppendChild(Xnode)
            Else
                Xnode.InnerText = DftValue
            End If
            ' Clearing the attributes first leaves the relevance mark as the element's only
            ' attribute.
            Xnode.Attributes.RemoveAll()
            Xnode.Attributes.Append(XMLDoc.CreateAttribute(RelevantAttributeName))
            Xnode.Attributes(RelevantAttributeName).Value = "TRUE"
        End Sub
        ''' <summary>
        ''' True only for an element written through SetProp since the last load; loaded XML carries
        ''' no mark, so CorrigeDoc enforces only values the caller set.
        ''' </summary>
        Public Function PropValueIsRelevant(ByVal pProperty As String) As Boolean
            Dim Xnode As XmlNode = _DocNodes.Item(pProperty)
            If Xnode Is Nothing Then
                Return False
            Else
                If Xnode.Attributes(RelevantAttributeName) Is Nothing OrElse _
                   Not Xnode.Attributes(RelevantAttributeName).Value = "TRUE" Then
                    Return False
                End If
            End If
            Return True
        End Function
        ''' <summary>
        ''' Reads a header field, returning empty text when the element is absent. The text is
        ''' HTML-decoded, and for enum properties other than U_ fields the stored member name is
        ''' parsed back into the enum type before being converted to String.
        ''' </summary>
        Public Function GetProp(ByVal pProperty As String, Optional ByVal pTranslateEnum As Boolean = True) As String
            Dim Xnode As XmlNode = _DocNodes.Item(pProperty)
            Dim DftValue As String

            If Xnode Is Nothing Then
                DftValue = ""
            Else
                DftValue = System.Web.HttpUtility.HtmlDecode(Xnode.InnerText)
            End If

            If pTranslateEnum AndAlso Not pProperty.StartsWith("U_") AndAlso IDoc.GetProperty(pProperty).PropertyType.Name.EndsWith("Enum") Then
                Dim enType As Type = Type.GetType("SAPbobsCOM." & IDoc.GetProperty(pProperty).PropertyType.Name & ",Interop.SAPbobsCOM", False, True)
                DftValue = CStr([Enum].Parse(enType, DftValue))
            End If

            Return DftValue
        End Function
        Public Function PropExists(ByVal pProperty As String) As Boolean
            If _DocNodes.Item(pProperty) Is Nothing Then Return False
            Return True
        End Function
        ''' <summary>
        ''' Removing the element drops the field from the XML sent on save, which differs from
        ''' SetProp with an empty value.
        ''' </summary>
        Public Sub RemoveProp(ByVal pProperty As String)
            If PropExists(pProperty) Then
                _DocNodes.RemoveChild(_DocNodes.Item(pProperty))
            End If
        End Sub
        ''' <summary>
        ''' Serialises the tree, removes the relevance attributes by text replacement, then passes
        ''' the result through StrCleanInnerXML; Add and Update send this full form in their retry
        ''' and second pass.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return StrCleanInnerXML(XMLDoc.InnerXml.Replace("OPT1_VALUE_RELEVANT=""TRUE""", ""), False)
        End Function
        ''' <summary>
        ''' True when the current TaxExtension row holds any one of the fourteen address fields,
        ''' telling VerifUpdate to check addresses; PropExists selects, and if needed creates, a
        ''' first row when none is current.
        ''' </summary>
        Private Function UseRDR12() As Boolean
            Dim Res As Boolean = False
            For Each StrChamp As String In "StreetS, BlockS, BuildingS, CityS, ZipCodeS, StateS, CountryS, StreetB, BlockB, BuildingB, CityB, ZipCodeB, StateB, CountryB".Replace(" ", "").Split(",")
                If TaxExtension.PropExists(StrChamp) Then
                    Res = True
                    Exit For
                End If
            Next
            Return Res
        End Function
        ''' <summary>
        ''' DocTaxProp receives a property of the saved record; VB copies the assigned value back
        ''' into that property when the call returns, so the record itself is changed. Returns True
        ''' only when a change was made.
        ''' </summary>
        Private Function CheckAndUpdateTaxExtensionField(ByRef DocTaxProp As Object, ByVal Val As String) As Boolean
            If DocTaxProp <> Val Then
                DocTaxProp = Val
                Return True '< Need to save document
            Else
                Return False
            End If

        End Function
        ''' <summary>
        ''' Re-reads the saved record and aligns it with what this object requested: addresses when
        ''' UseRDR12 holds, each line's Quantity, then prices, weights and the header discount
        ''' through CorrigeDoc. Any difference leads to one Update of the record; if that fails, an
        ''' exception tells the user to fix the address by hand.
        ''' </summary>
        Private Sub VerifUpdate()
            Dim DocEntry As Integer
            Dim Line As Integer
            Dim Correction_Non_Ecrite As Boolean = False
            Dim DocEntryV As String = GetProp("DocEntry")
            ' DocEntry from the XML wins; otherwise the key remembered by GetByKey is used, which
            ' is -1 if none was loaded.
            DocEntry = IIf(DocEntryV.Trim <> "", xVal(DocEntryV), _DocEntry)
            Dim oDoc As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(DocType)
            oDoc.GetByKey(DocEntry)

            'Adresses
            If UseRDR12() Then
                ' Or evaluates both sides without short-circuit, so every field is compared and
                ' corrected even after an earlier one changed.
                Correction_Non_Ecrite = Correction_Non_Ecrite Or CheckAndUpdateTaxExtensionField(oDoc.TaxExtension.StreetS, TaxExtension.GetProp("StreetS"))
                Correction_Non_Ecrite = Correction_Non_Ecrite Or CheckAndUpdateTaxExtensionField(oDoc.TaxExtension.BlockS, TaxExtension.GetProp("BlockS"))
                Correction_Non_Ecrite = Correction_Non_Ecrite Or CheckAndUpdateTaxExtensionField(oDoc.TaxExtension.CityS, TaxExtension.GetProp("CityS"))
                Correction_Non_Ecrite = Correction_Non_Ecrite Or CheckAndUpdateTaxExtensionField(oDoc.TaxExtension.ZipCodeS, TaxExtension.GetProp("ZipCodeS"))
                Correction_Non_Ecrite = Correction_Non_Ecrite Or CheckAndUpdateTaxExtensionField(oDoc.TaxExtension.StateS, TaxExtension.GetProp("StateS"))
                Correction_Non_Ecrite = Correction_Non_Ecrite Or CheckAndUpdateTaxExtensionField(oDoc.TaxExtension.CountryS, TaxExtension.GetProp("CountryS"))

                Correction_Non_Ecrite = Correction_Non_Ecrite Or CheckAndUpdateTaxExtensionField(oDoc.TaxExtension.StreetB, TaxExtension.GetProp("StreetB"))
                Correction_Non_Ecrite = Correction_Non_Ecrite Or CheckAndUpdateTaxExtensionField(oDoc.TaxExtension.BlockB, TaxExtension.GetProp("BlockB"))
                Correction_Non_Ecrite = Correction_Non_Ecrite Or CheckAndUpdateTaxExtensionField(oDoc.TaxExtension.CityB, TaxExtension.GetProp("CityB"))
                Correction_Non_Ecrite = Correction_Non_Ecrite Or CheckAndUpdateTaxExtensionField(oDoc.TaxExtension.ZipCodeB, TaxExtension.GetProp("ZipCodeB"))
                Correction_Non_Ecrite = Correction_Non_Ecrite Or CheckAndUpdateTaxExtensionField(oDoc.TaxExtension.StateB, TaxExtension.GetProp("StateB"))
                Correction_Non_Ecrite = Correction_Non_Ecrite Or CheckAndUpdateTaxExtensionField(oDoc.TaxExtension.CountryB, TaxExtension.GetProp("CountryB"))
            End If

            'Quantites
            With oDoc.Lines
                ' Saved line i is paired with XML line i by position, so both must list the lines
                ' in the same order; e.g. XML Quantity 5 against saved 4 writes 5 and marks the
                ' record for update.
                For Line = 0 To .Count - 1
                    .SetCurrentLine(Line)
                    Me.Lines.SetCurrentLine(Line)
                    If Not .Quantity = xVal(Me.Lines.GetProp("Quantity")) Then
                        .Quantity = xVal(Me.Lines.GetProp("Quantity"))
                        Correction_Non_Ecrite = True
                    End If
                Next
            End With

            If CorrigeDoc(oDoc) Then Correction_Non_Ecrite = True

            If Correction_Non_Ecrite Then
                AddLog(My.Application.Info.ProductName & " : SBOTools : XMLHelper.clsDocument : VerifUpdate : Adresses ou quantités incorrectes. Correction automatique.", 2)
                If oDoc.Update <> 0 Then
                    Throw New Exception("Document enregistré, mais adresses ou quantités incorrectes et la correction automatique a échouée !" & vbNewLine &
                                        "Veuillez corriger manuellement l'adresse dans SAP Business One." & vbNewLine &
                                        vbNewLine &
                                        "Détail=" & SBOcomp.GetLastErrorDescription)
                End If
            End If


            ' This oDoc is the local variable, so only the temporary record is released and the
            ' one kept by GetByKey stays.
            ObsaTix.Objets.ReleaseComObject(oDoc)
        End Sub
        ''' <summary>
        ''' Rewrites prices and weights on the saved record's lines to the caller-set values, only
        ''' for lines whose U_IXVINOR_BDT_TYPE is std or alt, then sets the header DiscountPercent
        ''' if it was set and differs. Returns True when anything changed, so VerifUpdate saves.
        ''' </summary>
        Private Function CorrigeDoc(ByRef pDoc As SAPbobsCOM.Documents)
            Dim ShouldSave As Boolean = False
            ' Carries across iterations: set on a sales-tree line, left unchanged on the
            ' ingredient lines after it, reset by any other tree type.
            Dim CompoIsMere As Boolean = False
            Dim line As Integer
            With pDoc.Lines
                For line = 0 To .Count - 1
                    .SetCurrentLine(line)
                    'Si compo dans la mère, que la mere soit pas calculée par ses composants
                    Dim InvoiceItemType As String = .UserFields.Fields.Item("U_IXVINOR_BDT_TYPE").Value

                    Dim TreeType As BoItemTreeTypes = .TreeType
                    ' Only lines whose U_IXVINOR_BDT_TYPE is "std" or "alt" are touched, weight
                    ' included; every other line is left as saved.
                    If InvoiceItemType = "std" OrElse InvoiceItemType = "alt" Then
                        ' A sales-tree parent counts as not priced by its components when OADM has
                        ' TreePricOn = N and the item's OITT tree does not hide components. In
                        ' that case the parent line is skipped and its ingredient lines are
                        ' corrected; otherwise the parent is corrected and its ingredients
                        ' skipped.
                        If TreeType = BoItemTreeTypes.iSalesTree AndAlso GetSelect("SELECT 1 FROM OADM WHERE ""TreePricOn""= 'N' AND NOT EXISTS(SELECT 1 FROM OITT WHERE ""HideComp"" = 'Y' AND ""Code"" = '" & StrClean(.ItemCode, False) & "')") = "1" Then
                            CompoIsMere = True
                        ElseIf Not TreeType = BoItemTreeTypes.iIngredient Then
                            CompoIsMere = False
                        End If

                        If CompoIsMere AndAlso TreeType = BoItemTreeTypes.iSalesTree Then Continue For '< Rien à corriger si composant de la mere et d'après définition mere incorrecte
                        If Not CompoIsMere AndAlso TreeType = BoItemTreeTypes.iIngredient Then Continue For '< Rien à corriger si compo d'un compo et d'après définition c'est correct

                        Me.Lines.SetCurrentLine(line)

                        'Correction de coherence entre LineTotal, Quantity, UnitPrice, DiscountPercent, Price
                        'Priorité à LineTotal, sinon DiscountPercent, sinon UnitPrice et enfin Price
                        Dim LineTotalStr As String = ""
                        ' Only caller-set values take part; a field never written through SetProp
                        ' stays empty here and is ignored.
                        If Me.Lines.PropValueIsRelevant("LineTotal") Then LineTotalStr = Me.Lines.GetProp("LineTotal")
                        Dim DiscountPercentStr As String = ""
                        If Me.Lines.PropValueIsRelevant("DiscountPercent") Then DiscountPercentStr = Me.Lines.GetProp("DiscountPercent")
                        Dim UnitPriceStr As String = ""
                        If Me.Lines.PropValueIsRelevant("UnitPrice") Then UnitPriceStr = Me.Lines.GetProp("UnitPrice")
                        Dim PriceStr As String = ""
                        If Me.Lines.PropValueIsRelevant("Price") Then PriceStr = Me.Lines.GetProp("Price")

                        ' The first relevant field that differs from the saved line leads to a
                        ' correction; when none differs, pricing is skipped and only the weight is
                        ' checked.
                        If Not LineTotalStr = "" AndAlso Not xVal(LineTotalStr) = .LineTotal Then
                            '.LineTotal fait foi
                        ElseIf Not DiscountPercentStr = "" AndAlso Not xVal(DiscountPercentStr) = .DiscountPercent Then
                            '.DiscountPercent fait foi
                        ElseIf Not UnitPriceStr = "" AndAlso Not xVal(UnitPriceStr) = .UnitPrice Then
                            '.UnitPrice fait foi
                        ElseIf Not PriceStr = "" AndAlso Not xVal(PriceStr) = .Price Then
                            '.Price fait foi
                        Else
                            'Rien à corriger sur les prix
                            GoTo Arret_compar_Calc_Righ_Line
                        End If
                        ' DiscountPercent set to exactly "0": e.g. LineTotal 100 with Quantity 4
                        ' gives UnitPrice and Price 25. Without LineTotal, UnitPrice or else Price
                        ' sets both prices, and LineTotal becomes price × Quantity.
                        If DiscountPercentStr = "0" Then
                            If Not LineTotalStr = "" Then
                                .LineTotal = xVal(LineTotalStr)
                                .DiscountPercent = 0
                                .UnitPrice = .LineTotal / .Quantity
                                .Price = .UnitPrice
                            Else
                                If Not UnitPriceStr = "" Then
                                    .UnitPrice = xVal(UnitPriceStr)
                                    .Price = xVal(UnitPriceStr)
                                ElseIf Not PriceStr = "" Then
                                    .Price = xVal(PriceStr)
                                    .UnitPrice = xVal(PriceStr)
                                End If
                                .DiscountPercent = 0
                                .LineTotal = .UnitPrice * .Quantity
                            End If
                        Else
                            ' With a discount and a LineTotal: e.g. LineTotal 90, Quantity 2,
                            ' DiscountPercent 10 gives Price 45 and UnitPrice 90 / 2 / 0.9 = 50.
                            ' If UnitPrice 60 was also set, it is kept and DiscountPercent becomes
                            ' (1 - 45 / 60) × 100 = 25.
                            If Not LineTotalStr = "" Then
                                .LineTotal = xVal(LineTotalStr)
                                If Not DiscountPercentStr = "" Then .DiscountPercent = xVal(DiscountPercentStr)
                                .Price = .LineTotal / .Quantity

                                If UnitPriceStr = "" Then
                                    .UnitPrice = .LineTotal / .Quantity / (1 - .DiscountPercent / 100)
                                Else
                                    .UnitPrice = xVal(UnitPriceStr)
                                    .DiscountPercent = (1 - (.LineTotal / .Quantity) / .UnitPrice) * 100
                                End If
                            Else
                                ' Without LineTotal: e.g. UnitPrice 50 with DiscountPercent 10
                                ' gives Price 45 and LineTotal 45 × Quantity; starting from Price
                                ' 45 instead, UnitPrice is 45 / 0.9 = 50.
                                If Not DiscountPercentStr = "" Then .DiscountPercent = xVal(DiscountPercentStr)

                                If Not UnitPriceStr = "" Then
                                    .UnitPrice = xVal(UnitPriceStr)
                                    .Price = .UnitPrice * (1 - .DiscountPercent / 100)
                                ElseIf Not PriceStr = "" Then
                                    .Price = xVal(PriceStr)
                                    .UnitPrice = .Price / (1 - .DiscountPercent / 100)
                                End If
                                .LineTotal = .Price * .Quantity
                            End If
                        End If
                        ShouldSave = True

' Reached both after a price correction and when prices already match, so the weight is checked in
' either case.
Arret_compar_Calc_Righ_Line:
                        'Poids
                        If Me.Lines.PropValueIsRelevant("Weight1") Then
                            Dim Weight1Str As String = Me.Lines.GetProp("Weight1")
                            If Not Weight1Str = "" Then
                                If Not .Weight1 = xVal(Weight1Str) Then
                                    .Weight1 = xVal(Weight1Str)
                                    ShouldSave = True
                                End If
                            End If
                        End If
                    End If
                Next
            End With

            'Remise globale
            If PropValueIsRelevant("DiscountPercent") AndAlso Not pDoc.DiscountPercent = xVal(GetProp("DiscountPercent")) Then
                pDoc.DiscountPercent = xVal(GetProp("DiscountPercent"))
                ShouldSave = True
            End If

            Return ShouldSave
        End Function

        ''' <summary>
        ''' Typed accessors over header fields: Get converts the stored text with xVal, and Set goes
        ''' through SetProp, so the field is marked relevant.
        ''' </summary>
        Public Property Series() As Integer
            Get
                Return CInt(xVal(GetProp("Series")))
            End Get
            Set(ByVal value As Integer)
                SetProp("Series", Str(value))
            End Set
        End Property
        Public Property SeriesString() As String
            Get
                Return GetProp("SeriesString")
            End Get
            Set(ByVal value As String)
                SetProp("SeriesString", value)
            End Set
        End Property
        Public Property AttachmentEntry() As Integer
            Get
                Return CInt(xVal(GetProp("AttachmentEntry")))
            End Get
            Set(ByVal value As Integer)
                SetProp("AttachmentEntry", Str(value))
            End Set
        End Property

        ''' <summary>
        ''' Setting also rewrites AdmInfo/Object, so the XML sent on save carries the new type.
        ''' </summary>
        Public Property DocObjectCode() As Integer
            Get
                Return DocType
            End Get
            Set(ByVal value As Integer)
                DocType = value
                XMLDoc.SelectSingleNode("/BOM/BO/AdmInfo/Object").InnerText = value.ToString
            End Set
        End Property

        ''' <summary>
        ''' Loads record pDocEntry into the tree in export/import XML mode, restores the previous
        ''' export type, remembers the key and rebuilds the wrappers. For a missing key the tree is
        ''' left as it was, the held record is cleared and False is returned.
        ''' </summary>
        Public Function GetByKey(ByVal pDocEntry As Integer) As Boolean
            oDoc = SBOcomp.GetBusinessObject(DocType)
            Dim Res As Boolean = oDoc.GetByKey(pDocEntry)
            If Res Then 'S'il n'existe pas pas vraiment la peine de parser le XML ni de charger les array ...
                Dim old As BoXmlExportTypes = SBOcomp.XmlExportType
                SBOcomp.XmlExportType = BoXmlExportTypes.xet_ExportImportMode
                SBOcomp.XMLAsString = True
                XMLDoc.LoadXml(StrCleanInnerXML(oDoc.GetAsXML, False))
                SBOcomp.XmlExportType = old
                _DocEntry = pDocEntry
                InitObjetsFromXML()
            Else
                oDoc = Nothing
            End If
            Return Res
        End Function


        ''' <summary>
        ''' Cancels the record loaded by GetByKey and returns the DI code, or -1 when no record is
        ''' held.
        ''' </summary>
        Public Function Cancel() As Integer
            If oDoc Is Nothing Then
                Return -1
            Else
                Return oDoc.Cancel
            End If
        End Function

        ''' <summary>
        ''' Adds a new record from the tree and returns the DI code, 0 on success. Problems found by
        ''' PreCheck raise an exception unless pByPassPrecheck is True; save failures are logged,
        ''' not thrown.
        ''' </summary>
        Public Function Add(Optional ByVal pByPassPrecheck As Boolean = False) As Integer
            If Not pByPassPrecheck Then
                Dim PreCheckResult As String = PreCheck()
                If Not PreCheckResult = "" Then
                    Throw New Exception(PreCheckResult)
                End If
            End If

            Dim NewDoc As Documents
            Dim res As Integer

            SBOcomp.XmlExportType = BoXmlExportTypes.xet_ExportImportMode
            NewDoc = SBOcomp.GetBusinessObject(DocType)

            SBOcomp.XMLAsString = True

            ' Works on a clone, so Clean and the attribute removal never change this object's own
            ' tree.
            Dim DocDup = DirectCast(XMLDoc.Clone(), XmlDocument)

            If SaveMode = enXmlSaveMode.En2_Passe_CorrectionBugSAP_NULL_VIDE Then Clean(DocDup.DocumentElement)
            NewDoc.Browser.ReadXml(StrCleanInnerXMLForDIAPI(DocDup.InnerXml.Replace("OPT1_VALUE_RELEVANT=""TRUE""", "")), 0)
            res = NewDoc.Add
            ' A failure that comes with a real error message is only logged below; a failure with
            ' no message, or one containing "Erreur interne", is retried once through
            ' GetBusinessObjectFromXML with the full ToString form.
            If Not res = 0 AndAlso Not SBOcomp.GetLastErrorDescription = "" AndAlso _
               Not SBOcomp.GetLastErrorDescription.Contains("Erreur interne") Then
            ElseIf Not res = 0 AndAlso (SBOcomp.GetLastErrorDescription = "" OrElse SBOcomp.GetLastErrorDescription.Contains("Erreur interne")) Then
                'Echec sans message d'erreur exploitable
                'Tentative avec GetBusinessObjectFromXML
                AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Add : Echec d'enregistrement avec NewDoc.Browser.ReadXml+Add sans message d'erreur en retour. -> Tentative avec GetBusinessObjectFromXML", 2)
                SBOcomp.XMLAsString = True
                NewDoc = SBOcomp.GetBusinessObjectFromXML(StrCleanInnerXMLForDIAPI(Me.ToString), 0)
                res = NewDoc.Add
            End If
            If Not res = 0 Then
                AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Add failed : " & SBOcomp.GetLastErrorDescription, 1)
            End If

            ' Second pass: the new record is reloaded by the returned key, then the full XML,
            ' empty fields included, is read over it and saved with Update.
            If SaveMode = enXmlSaveMode.En2_Passe_CorrectionBugSAP_NULL_VIDE AndAlso _
               res = 0 AndAlso (NewDoc.GetByKey(SBOcomp.GetNewObjectKey)) Then
                'Deuxième passe avec les champs vides
                NewDoc.Browser.ReadXml(StrCleanInnerXMLForDIAPI(Me.ToString), 0)
                res = NewDoc.Update
                If Not res = 0 Then
                    AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Update failed : " & SBOcomp.GetLastErrorDescription, 1)
                End If
            End If

            Return res
        End Function

        ''' <summary>
        ''' Element names that Clean keeps even when empty; filled on first use with ShipToCode.
        ''' </summary>
        Private ReadOnly Property colCleanException As Collection
            Get
                If _colCleanException.Count = 0 Then
                    _colCleanException.Add("ShipToCode", "ShipToCode")
                End If

                Return _colCleanException
            End Get
        End Property
        ''' <summary>
        ''' Recursively removes each element whose only child is a text node with empty text, except
        ''' names in colCleanException; elements with child elements are descended into.
        ''' </summary>
        Private Sub Clean(ByRef Node As XmlNode)
            'Afin de gérer les champs rajouté en 2011 (non présents en 2007).
TryNext:
            For Each child As XmlNode In Node.ChildNodes
                If child.ChildNodes.Count = 1 AndAlso _
                   child.FirstChild.NodeType = XmlNodeType.Text Then

                    If Not colCleanException.Contains(child.Name) Then
                        If child.InnerText = "" Then
                            Node.RemoveChild(child)
                            ' Removing a child invalidates the For Each over ChildNodes, so the
                            ' scan of this node restarts from its first child.
                            GoTo TryNext
                        End If
                    End If
                Else
                    Clean(child)
                End If
            Next
        End Sub
        ''' <summary>
        ''' Returns an empty string when the document passes, otherwise one message line per
        ''' problem; only the bill-of-materials check runs.
        ''' </summary>
        Function PreCheck() As String
            Dim Res As String
            'Vérification des nomenclatures
            Res = PreCheckBom()

            Return Res
        End Function


        ''' <summary>
        ''' Compares each line's TreeType letter with the item's tree type in OITT. For an existing
        ''' document, a line whose LineNum still holds the same ItemCode is not checked again.
        ''' </summary>
        Private Function PreCheckBom() As String
            Dim Res As String

            Res = ""
            Dim TableName As String = DI.Documents.ObjectTypeToTableName(XMLDoc.SelectSingleNode("/BOM/BO/AdmInfo/Object").InnerText)

            Dim DocEntry As String = ""
            If Not XMLDoc.SelectSingleNode("/BOM/BO/Documents/row/DocEntry") Is Nothing Then _
                                  DocEntry = XMLDoc.SelectSingleNode("/BOM/BO/Documents/row/DocEntry").InnerText

            Dim Rqt As Recordset
            Dim htLineOldItem As New Dictionary(Of Integer, String)
            Dim Line_Num As Integer
            Dim ItemCode As String
            Dim TreeType As String
            If DocEntry <> "" Then
                'Mise a jour, pas d'evolution des compo possible, on ne reverifie donc pas cette partie
                Dim oCompany As SAPbobsCOM.Company = Nothing
                Dim BOManager = New DI.BusinessObjectManager(oCompany)
                Try
                    Rqt = BOManager.GetBusinessObject(BoObjectTypes.BoRecordset)
                    ' Existing lines are read from the line table named by TableName followed by
                    ' 1, mapped from LineNum to ItemCode.
                    Rqt.DoQuery("SELECT ""LineNum"", ""ItemCode"" from " & TableName & "1 where ""DocEntry""=" & CInt(DocEntry))
                    While Not Rqt.EoF
                        htLineOldItem.Add(Rqt.Fields.Item(0).Value, Rqt.Fields.Item(1).Value)
                        Rqt.MoveNext()
                    End While
                Finally
                    If Not BOManager Is Nothing Then BOManager.Dispose()
                End Try
            End If

            Dim TreeTypeNode As XmlNode
            Dim ItemCodeNode As XmlNode
            Dim LineNumNode As XmlNode

            For Each OneLineNode As XmlNode In XMLDoc.SelectNodes("/BOM/BO/Document_Lines/row")
                ItemCodeNode = OneLineNode.SelectSingleNode("./ItemCode")
                TreeTypeNode = OneLineNode.SelectSingleNode("./TreeType")
                LineNumNode = OneLineNode.SelectSingleNode("./LineNum")
                ItemCode = "" : Line_Num = -1 : TreeType = ""
                If Not ItemCodeNode Is Nothing Then ItemCode = ItemCodeNode.InnerText
                If Not TreeTypeNode Is Nothing Then TreeType = TreeTypeNode.InnerText
                If Not LineNumNode Is Nothing Then Line_Num = LineNumNode.InnerText

                If Not TreeType = "" Then
                    Select Case TreeType
                        Case "T", "iTemplateTree" : TreeType = "T"
                        Case "S", "iSalesTree" : TreeType = "S"
                        Case "I", "iIngredient" : TreeType = "I"
                        Case Else : TreeType = "N"
                    End Select

                    ' For a new document the map is empty, so every line that has a TreeType is
                    ' checked.
                    If Not htLineOldItem.ContainsKey(Line_Num) OrElse _
                       Not htLineOldItem(Line_Num) = ItemCode Then

                        If Not ItemCode = "" AndAlso Not TreeType = "I" AndAlso Not TreeType = "T" Then
                            ' Prefixing N and keeping the last character turns an empty result,
                            ' meaning an item with no tree, into N.
                            Dim TreeTypeOITT As String = Right("N" & GetSelect("SELECT ""TreeType"" from OITT where ""Code""='" & StrClean(ItemCode, False) & "'"), 1)

                            ' OITT types P and A count as N, so such items pass only when sent as
                            ' N.
                            If TreeTypeOITT = "P" OrElse TreeTypeOITT = "A" Then
                                TreeTypeOITT = "N"
                            End If


                            If TreeTypeOITT = "T" AndAlso TreeType = "N" Then
                                'Un article modèle présent sur le document ne modifie pas la compo parente
                                TreeTypeOITT = "N"
                            End If

                            ' e.g. OITT S against a document line sent as N adds a message naming
                            ' the item with "(OITT : S;Document : N)".
                            If Not TreeTypeOITT = TreeType Then
                                Res = Res & "Catégorie de nomenclature invalide pour l'article " & ItemCodeNode.InnerText & " dans le document " & _
                                "(OITT : " & TreeTypeOITT & ";" & _
                                "Document : " & TreeType & ")." & vbNewLine
                            End If
                        End If
                    End If
                End If
            Next

            Return Res
        End Function


        ''' <summary>
        ''' Saves the tree over an existing record and returns the DI code, 0 on success. It uses
        ''' the same precheck and clone handling as Add, but tries UpdateFromXML first and ReadXml
        ''' plus Update as the fallback. In two-pass mode a successful first pass is followed by the
        ''' full XML with the same fallback. VerifUpdate runs only when the final code is 0 and
        ''' pAutoVerif is True.
        ''' </summary>
        Public Function Update(Optional ByVal pAutoVerif As Boolean = True, Optional ByVal pByPassPrecheck As Boolean = False) As Integer
            Dim pFichierTemporaire As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\~OPT1" & Format(Now, "yyyyMMddhhmmssffff") & ".TMP"
            If Not pByPassPrecheck Then
                Dim PreCheckResult As String = PreCheck()
                If Not PreCheckResult = "" Then
                    Throw New Exception(PreCheckResult)
                End If
            End If

            Dim NewDoc As Documents
            Dim res As Integer
            SBOcomp.XmlExportType = BoXmlExportTypes.xet_ExportImportMode
            NewDoc = SBOcomp.GetBusinessObject(DocType)


            SBOcomp.XMLAsString = True

            Dim oXmlOut As XmlDocument
            oXmlOut = DirectCast(XMLDoc.Clone(), XmlDocument)
            If SaveMode = enXmlSaveMode.En2_Passe_CorrectionBugSAP_NULL_VIDE Then Clean(oXmlOut.DocumentElement)
            res = NewDoc.UpdateFromXML(StrCleanInnerXMLForDIAPI(oXmlOut.InnerXml.Replace("OPT1_VALUE_RELEVANT=""TRUE""", "")))

            If Not res = 0 AndAlso Not SBOcomp.GetLastErrorDescription = "" AndAlso _
               Not SBOcomp.GetLastErrorDescription.Contains("Erreur interne") Then
            ElseIf Not res = 0 AndAlso (SBOcomp.GetLastErrorDescription = "" OrElse SBOcomp.GetLastErrorDescription.Contains("Erreur interne")) Then
                'Echec sans message d'erreur exploitable
                'Tentative avec NewDoc.Browser.ReadXml+Update
                AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Update : Echec d'enregistrement avec NewDoc.UpdateFromXML sans message d'erreur en retour. -> Tentative avec NewDoc.Browser.ReadXML+Update", 2)
                ' The retry uses a new business object rather than the one whose update failed.
                NewDoc = SBOcomp.GetBusinessObject(DocType)
                SBOcomp.XMLAsString = True
                NewDoc.Browser.ReadXml(StrCleanInnerXMLForDIAPI(oXmlOut.InnerXml.Replace("OPT1_VALUE_RELEVANT=""TRUE""", "")), 0)
                res = NewDoc.Update
            End If
            If Not res = 0 Then
                AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Update failed : " & SBOcomp.GetLastErrorDescription, 1)
            Else
                If SaveMode = enXmlSaveMode.En2_Passe_CorrectionBugSAP_NULL_VIDE Then
                    ' Second pass with the full XML, empty fields included, so fields removed by
                    ' Clean are written too.
                    res = NewDoc.UpdateFromXML(StrCleanInnerXMLForDIAPI(Me.ToString))
                    If Not res = 0 AndAlso Not SBOcomp.GetLastErrorDescription = "" AndAlso _
                       Not SBOcomp.GetLastErrorDescription.Contains("Erreur interne") Then
                    ElseIf Not res = 0 AndAlso (SBOcomp.GetLastErrorDescription = "" OrElse SBOcomp.GetLastErrorDescription.Contains("Erreur interne")) Then
                        'Echec sans message d'erreur exploitable
                        'Tentative avec NewDoc.Browser.ReadXml+Update
                        AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Update : Echec d'enregistrement avec NewDoc.UpdateFromXML sans message d'erreur en retour. -> Tentative avec NewDoc.Browser.ReadXML+Update", 2)
                        NewDoc = SBOcomp.GetBusinessObject(DocType)
                        SBOcomp.XMLAsString = True
                        NewDoc.Browser.ReadXml(StrCleanInnerXMLForDIAPI(Me.ToString), 0)
                        res = NewDoc.Update
                    End If
                    If Not res = 0 Then
                        AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Update failed : " & SBOcomp.GetLastErrorDescription, 1)
                    End If
                End If
            End If
            If res = 0 AndAlso pAutoVerif Then VerifUpdate()
            Return res
        End Function


        Public Function GetAsXML() As String
            Return Me.ToString
        End Function

        ''' <summary>
        ''' Treats pXML as XML text when SBOcomp.XMLAsString is True, otherwise as a file path.
        ''' </summary>
        Public Sub LoadFromXML(ByVal pXML As String)
            If SBOcomp.XMLAsString Then
                LoadFromXMLString(pXML)
            Else
                LoadFromXMLFile(pXML)
            End If
        End Sub

        Public Sub LoadFromXMLString(ByVal pXMLString As String)
            ' The text passes through StrCleanInnerXML before parsing, which LoadFromXMLFile does
            ' not do.
            XMLDoc.LoadXml(StrCleanInnerXML(pXMLString, False))
            InitObjetsFromXML()
        End Sub

        Public Sub LoadFromXMLFile(ByVal pFile As String)
            XMLDoc.Load(pFile)
            InitObjetsFromXML()
        End Sub
    End Class
End Class
