' Installs and queries an ecotaxe setup for an SAP Business One company, and computes ecotaxe
' amounts and VAT codes for document lines. CheckInstall is the entry point. It runs the metadata
' passes, creates the UDO, calls SwitchParams between passes, then adds the SQL functions and, on
' request, the formatted searches. The standard DEEE and SORECOP rows are seeded from
' tab-separated files through a GeneralService, one header with one child line per row. The
' runtime functions fill the same formatted-search SQL templates with literal values, so a query
' written for a form can also run outside one.
Imports ObsaTix
Imports ObsaTix.Objets

Partial Public Class clsEcotaxe

    ''' <summary>
    ''' Result of GetEcotaxeManagementInCompany and PromptEcotaxeManagement, telling which of the
    ''' two storage schemes a company uses, if any.
    ''' </summary>
    Public Enum en_EcotaxeManagement As Integer
        None = 0
        DEEE_SORECOP_UDT = 1
        Ecotaxe_UDO = 2
    End Enum

#Region "Installation"

    ''' <summary>
    ''' Category under which every formatted search registered in this class is grouped.
    ''' </summary>
    Private Const CategoryFMS As String = "OPT1_Ecotaxe"

    ''' <summary>
    ''' Each step below logs its own heading before running.
    ''' </summary>
    Public Shared Function CheckInstall(Optional ByVal pOverridesFMS As Boolean = False) As Boolean

        Dim oRet As Boolean = False

        AddLog("Installation de la gestion de l'Ecotaxe", 3)

        ADO.VerifCnx()

        AddLog("Installation des TUs / ZUs (1ère passe)", 4)
        ' VB's Or evaluates both operands, so the UDO step and the second metadata pass run even
        ' when an earlier step returned True. The function returns True if any of the three steps
        ' did.
        oRet = CheckInstallUMD(1, Nothing, Nothing)

        AddLog("Installation de l'UDO", 4)
        oRet = oRet Or CheckInstallUDO()

        AddLog("Récupération des règles d'ecotaxe (ancien système vers le nouveau)", 4)
        ' SwitchParams is called once after the UDO exists and the first metadata pass is done,
        ' and again after the second pass. Keep these calls in this order relative to the install
        ' steps.
        SwitchParams(ADO.ADOcnSBO, 1)

        AddLog("Installation des TUs / ZUs (2ème passe)", 4)
        oRet = oRet Or CheckInstallUMD(2, Nothing, Nothing)

        AddLog("Réplication du paramétrage DEEE/SORECOP dans les articles avec les règles d'Ecotaxe", 4)
        SwitchParams(ADO.ADOcnSBO, 2)

        AddLog("Installation des fonctions SQL", 4)
        CheckInstallSQL(ADO.ADOcnSBO)

        AddLog("Installation des FMS", 4)
        ' The heading is logged either way, but the searches are only registered when the caller
        ' asks for it.
        If pOverridesFMS Then CheckInstallFMS()

        Return oRet

    End Function

    ''' <summary>
    ''' Returns True only when the UDO had to be created. An existing UDO gives False, but its
    ''' formatted search is still registered below.
    ''' </summary>
    Public Shared Function CheckInstallUDO() As Boolean
        Try
            Dim oStr As String
            Dim oRet As Boolean = False
            Dim SBOUserObjectsMD As SAPbobsCOM.UserObjectsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)

            If Not SBOUserObjectsMD.GetByKey(eridUDO_Ecotaxe) Then

                ' Switches the company to import/export XML mode with string output before
                ' building the metadata object from the embedded XML.
                SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
                SBOcomp.XMLAsString = True

                Dim xmlFields As New System.Xml.XmlDocument

                ' Versions above 910200 get the v9_1 XML definition and all others get the v9_0
                ' one.
                If SBOcomp.Version > 910200 Then
                    xmlFields.InnerXml = My.Resources.resEcotaxes.XML_UDO_v9_1
                Else
                    xmlFields.InnerXml = My.Resources.resEcotaxes.XML_UDO_v9_0
                End If

                SBOUserObjectsMD = SBOcomp.GetBusinessObjectFromXML(xmlFields.InnerXml, 0)


                ' Add returns non-zero on failure. The company's last error text is then put in
                ' the exception.
                If SBOUserObjectsMD.Add <> 0 Then
                    Throw New Exception("Impossible de créer l'UDO OPT1_ECOTAXE : " & SBOcomp.GetLastErrorDescription)
                End If

                oRet = True

            End If
            ' The metadata object is released whether or not the UDO was created.
            ObsaTix.Objets.ReleaseComObject(SBOUserObjectsMD)
            SBOUserObjectsMD = Nothing

            oStr = "UDO \ Fret SAP associé"
            If CheckFormatedSearch(CategoryFMS, oStr, My.Resources.resEcotaxes.FMS_UDOExpnsCode, "UDO_FT_OPT1_ECOTAXE", "18_U_E", "-1", Nothing, True) <> 0 Then
                Throw New Exception("Erreur sur " & oStr & " : " & SBOcomp.GetLastErrorDescription)
            End If

            Return oRet

        Catch ex As Exception
            ' The outer handler wraps every failure here, including the Add error above, and
            ' appends the stack trace to the message.
            Throw New Exception("Erreur lors de l'installation de l'UDO : " & ex.Message & vbNewLine & ex.StackTrace, ex)
        End Try
    End Function

    ''' <summary>
    ''' Registers the same set of formatted searches on each document form listed below, for freight
    ''' numbers 1 to 3. It then adds two searches on the UDO's child form. The first failing
    ''' registration throws and stops the rest.
    ''' </summary>
    Public Shared Sub CheckInstallFMS()
        Try

            Dim oStr


            ' These three collections map a freight number, used as the string key "1" to "3", to
            ' a field identifier for the expense code, unit price and VAT code.
            ' oExpnsCode(i.ToString) looks up by key, not by position.
            Dim oExpnsCode As New Collection
            oExpnsCode.Add("111", "1")
            oExpnsCode.Add("115", "2")
            oExpnsCode.Add("119", "3")

            Dim oUnitPrice As New Collection
            oUnitPrice.Add("112", "1")
            oUnitPrice.Add("116", "2")
            oUnitPrice.Add("120", "3")

            Dim oVatCode As New Collection
            oVatCode.Add("127", "1")
            oVatCode.Add("133", "2")
            oVatCode.Add("145", "3")

            ' Each Duplet pairs a form code with a document table name. The table name fills
            ' @[Table] and @[Table12] in the SQL templates.
            Dim oDoc As New Collection
            oDoc.Add(New Duplet("149", "OQUT", Duplet.enTypeString.Normal))
            oDoc.Add(New Duplet("139", "ORDR", Duplet.enTypeString.Normal))
            oDoc.Add(New Duplet("142", "OPOR", Duplet.enTypeString.Normal))
            oDoc.Add(New Duplet("540000988", "OPQT", Duplet.enTypeString.Normal))

            oStr = ""

            For Each odup As Duplet In oDoc
                For i As Integer = 1 To 3

                    oStr = odup.Value & " / Fret " & i.ToString
                    ' @[Table12] is built by dropping the table's first letter and appending "12".
                    ' For example, "ORDR" gives Right("ORDR", 3) = "RDR", and then "RDR12".
                    If CheckFormatedSearch(CategoryFMS, oStr, My.Resources.resEcotaxes.FMS_GetExpnsCode.Replace("@[FretNum]", i.ToString).Replace("@[Table]", odup.Value).Replace("@[Table12]", Right(odup.Value, odup.Value.Length - 1) & "12"), _
                                                                    odup.Code, "38", oExpnsCode(i.ToString), "1", True) <> 0 Then
                        Throw New Exception("Erreur sur " & oStr & " : " & SBOcomp.GetLastErrorDescription)
                    End If

                    oStr = odup.Value & " / Fret " & i.ToString & " (DI)"
                    If CheckFormatedSearch(CategoryFMS, oStr, My.Resources.resEcotaxes.FMS_GetUnitPrice.Replace("@[FretNum]", i.ToString).Replace("@[Table]", odup.Value).Replace("@[Table12]", Right(odup.Value, odup.Value.Length - 1) & "12"), _
                                                                    odup.Code, "38", oUnitPrice(i.ToString), "21", True) <> 0 Then
                        Throw New Exception("Erreur sur " & oStr & " : " & SBOcomp.GetLastErrorDescription)
                    End If

                    oStr = odup.Value & " / Fret" & i.ToString & " - code TVA"
                    ' Stripping the freight digit from the name gives the three VAT searches of
                    ' one document the same name. IIf evaluates both resource branches, and
                    ' IsB1HVersion decides which query is used. These searches pass the matching
                    ' expense-code field where the others pass a fixed value.
                    If CheckFormatedSearch(CategoryFMS, oStr.Replace(i.ToString, ""), _
                                           IIf(IsB1HVersion, My.Resources.resEcotaxes.FMS_GetVATCode_HANA, My.Resources.resEcotaxes.FMS_GetVATCode_MSSQL).Replace("@[Table]", odup.Value), _
                                                                    odup.Code, "38", oVatCode(i.ToString), oExpnsCode(i.ToString), True) <> 0 Then
                        Throw New Exception("Erreur sur " & oStr & " : " & SBOcomp.GetLastErrorDescription)
                    End If

                Next i
                ' This search is registered once per document, outside the freight loop, under the
                ' same name for every document.
                oStr = "Doc / Exclusion Ecotaxe"
                If CheckFormatedSearch(CategoryFMS, oStr, My.Resources.resEcotaxes.FMS_CardIsExclusion, _
                                                                odup.Code, "U_OPT1_EcoExclusion", "-1", "4", True) <> 0 Then
                    Throw New Exception("Erreur sur " & oStr & " : " & SBOcomp.GetLastErrorDescription)
                End If

            Next

            oStr = "Pays d'application / FretSAP"
            ' The form ID is resolved from the UDO code with "P" appended. Both searches on that
            ' form pass False as the last argument, where the document searches pass True.
            If CheckFormatedSearch(CategoryFMS, oStr, My.Resources.resEcotaxes.FMS_UDOExpnsCode, _
                                    GetUserTableFormID(eridUDO_Ecotaxe & "P"), "3", "U_FretSAP", Nothing, False) <> 0 Then
                Throw New Exception("Erreur sur " & oStr & " : " & SBOcomp.GetLastErrorDescription)
            End If

            oStr = "Pays d'application / Pays"
            If CheckFormatedSearch(CategoryFMS, oStr, My.Resources.resEcotaxes.FMS_CountryList, _
                                    GetUserTableFormID(eridUDO_Ecotaxe & "P"), "3", "U_Pays", Nothing, False) <> 0 Then
                Throw New Exception("Erreur sur " & oStr & " : " & SBOcomp.GetLastErrorDescription)
            End If

        Catch ex As Exception
            Throw New Exception("Erreur lors de l'installation des FMS : " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decimal values are converted to Double before SetProperty. DBNull values are skipped, which
    ''' leaves the field at its default.
    ''' </summary>
    Private Shared Sub GeneralDataSetProperty(ByRef pGD As SAPbobsCOM.GeneralData, ByVal pPropertyName As String, ByVal pNewValue As Object)
        If pNewValue.GetType Is GetType(Decimal) Then
            pNewValue = CDbl(pNewValue)
        End If

        If pNewValue IsNot DBNull.Value Then
            pGD.SetProperty(pPropertyName, pNewValue)
        End If
    End Sub

    ''' <summary>
    ''' Seeds the DEEE parameters from ParamsStdO1_DEEE.csv under the application folder. Each data
    ''' row becomes one UDO record with a single child line carrying the price type and amount.
    ''' Every record gets the same expense code, pExpnsCode.
    ''' </summary>
    Private Shared Sub CheckInstallDEEE(ByRef pGS As SAPbobsCOM.GeneralService, ByVal pExpnsCode As Integer)
        Try
            Dim oCount As Integer = 0
            Dim oData As String
            Dim oNewData As String
            Dim oSplitData As String()
            Dim oReader As System.IO.StringReader
            Dim oGD As SAPbobsCOM.GeneralData
            Dim oGDC As SAPbobsCOM.GeneralDataCollection
            Dim oGDC_Child As SAPbobsCOM.GeneralData

            Try
                ' A failing count, such as a missing table, leaves oCount at 0, so the standard rows
                ' are seeded. Seeding happens only when no row is found.
                oCount = GetSelect("SELECT COUNT(""Code"") FROM ""@OPT1_DEEE""")
            Catch ex As Exception
                'Rien
            End Try

            If oCount = 0 Then
                oData = FileRead(My.Application.Info.DirectoryPath & "\Ecotaxe\ParamsStdO1_DEEE.csv", False, True, Nothing, True)

                oReader = New System.IO.StringReader(oData)
                ' The first ReadLine discards the header row, and the second reads the first data
                ' row.
                oNewData = oReader.ReadLine()
                oNewData = oReader.ReadLine()
                ' Columns by index: 0 code, 1 name, 2 description, 3 and 4 the lower and upper
                ' bounds, 5 and 6 the child line's price type and amount, 7 category, 8 flux.
                oSplitData = oNewData.Split(vbTab)

                ' Reading stops at the first empty line, or at the end of the text through the
                ' Nothing check below.
                While oNewData <> ""
                    oGD = pGS.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralData)

                    GeneralDataSetProperty(oGD, "Code", oSplitData(0))
                    GeneralDataSetProperty(oGD, "Name", oSplitData(1))
                    GeneralDataSetProperty(oGD, "U_Description", oSplitData(2))
                    GeneralDataSetProperty(oGD, "U_PallierBas", oSplitData(3))
                    GeneralDataSetProperty(oGD, "U_PallierHaut", oSplitData(4))
                    GeneralDataSetProperty(oGD, "U_Categorie", oSplitData(7))
                    GeneralDataSetProperty(oGD, "U_Flux", oSplitData(8))
                    GeneralDataSetProperty(oGD, "U_ExpnsCode", pExpnsCode)

                    oGDC = oGD.Child("OPT1_ECOTAXEL")
                    oGDC_Child = oGDC.Add()

                    GeneralDataSetProperty(oGDC_Child, "U_TypePrix", oSplitData(5))
                    GeneralDataSetProperty(oGDC_Child, "U_MontantS", oSplitData(6))

                    Try

                        pGS.Add(oGD)

                    Catch ex As Exception
                        ' The raw tab-separated row is put in the message so the failing line of
                        ' the file can be found.
                        Throw New Exception("Erreur lors de l'ajout de la ligne suivante dans l'UDO '" & eridUDO_Ecotaxe & "' : '" & oNewData & "'" & vbNewLine & "Avec le message suivant : " & ex.Message, ex)
                    End Try

                    oNewData = oReader.ReadLine()

                    If oNewData Is Nothing Then Exit While

                    oSplitData = oNewData.Split(vbTab)

                    ObsaTix.Objets.ReleaseComObject(oGDC_Child)
                    ObsaTix.Objets.ReleaseComObject(oGDC)
                    ObsaTix.Objets.ReleaseComObject(oGD)
                End While
            End If
        Catch ex As Exception
            Throw New Exception("Erreur lors de l'installation du paramétrage standard ZalteRen de la DEEE via le message suivant : " & ex.Message, ex)
        End Try
    End Sub

    Private Shared Sub CheckInstallSORECOP(ByRef pGS As SAPbobsCOM.GeneralService, ByVal pExpnsCode As Integer)
        Try
            Dim oCount As Integer = 0
            Dim oData As String
            Dim oNewData As String
            Dim oSplitData As String()
            Dim oReader As System.IO.StringReader
            Dim oGD As SAPbobsCOM.GeneralData
            Dim oGDC As SAPbobsCOM.GeneralDataCollection
            Dim oGDC_Child As SAPbobsCOM.GeneralData

            Try
                oCount = GetSelect("SELECT COUNT(""Code"") FROM ""@OPT1_SORECOP""")
            Catch ex As Exception
                'Rien
            End Try

            If oCount = 0 Then
                oData = FileRead(My.Application.Info.DirectoryPath & "\Ecotaxe\ParamsStdO1_SORECOP.csv", False, True, Nothing, True)

                oReader = New System.IO.StringReader(oData)
                oNewData = oReader.ReadLine()
                oNewData = oReader.ReadLine()
                oSplitData = oNewData.Split(vbTab)

                While oNewData <> ""
                    oGD = pGS.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralData)

                    GeneralDataSetProperty(oGD, "Code", oSplitData(0))
                    GeneralDataSetProperty(oGD, "Name", oSplitData(1))
                    GeneralDataSetProperty(oGD, "U_Description", oSplitData(2))
                    GeneralDataSetProperty(oGD, "U_PallierBas", oSplitData(3))
                    GeneralDataSetProperty(oGD, "U_PallierHaut", oSplitData(4))
                    GeneralDataSetProperty(oGD, "U_Categorie", "SORECOP")
                    GeneralDataSetProperty(oGD, "U_Flux", "SORECOP")
                    GeneralDataSetProperty(oGD, "U_ExpnsCode", pExpnsCode)

                    oGDC = oGD.Child("OPT1_ECOTAXEL")
                    oGDC_Child = oGDC.Add()

                    GeneralDataSetProperty(oGDC_Child, "U_TypePrix", oSplitData(5))
                    GeneralDataSetProperty(oGDC_Child, "U_MontantS", oSplitData(6))

                    Try

                        pGS.Add(oGD)

                    Catch ex As Exception
                        Throw New Exception("Erreur lors de l'ajout de la ligne suivante dans l'UDO '" & eridUDO_Ecotaxe & "' : '" & oNewData & "'" & vbNewLine & "Avec le message suivant : " & ex.Message, ex)
                    End Try

                    oNewData = oReader.ReadLine()

                    If oNewData Is Nothing Then Exit While

                    oSplitData = oNewData.Split(vbTab)

                    ObsaTix.Objets.ReleaseComObject(oGDC_Child)
                    ObsaTix.Objets.ReleaseComObject(oGDC)
                    ObsaTix.Objets.ReleaseComObject(oGD)
                End While
            End If
        Catch ex As Exception
            Throw New Exception("Erreur lors de l'installation du paramétrage standard ZalteRen de la SORECOP via le message suivant : " & ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "Ecotaxe"
    ''' <summary>
    ''' Fills the expense-code search template with literal values, so it runs without an open form.
    ''' The composite tokens such as $[@[Table12].CountryS] are replaced whole. @[Table] and
    ''' @[Table12] are not substituted on their own here, so only these exact tokens are matched.
    ''' The exclusion flag becomes 'Y' or 'N'.
    ''' </summary>
    Public Shared Function GetFretCode(ByVal pItemCode As String, ByVal pFretNum As Integer, ByVal pCountryS As String, ByVal pCountryB As String, ByVal pU_OPT1_EcoExclu As Boolean, ByVal pObjType As Integer) As Integer

        Dim oSQLReq As String = My.Resources.resEcotaxes.FMS_GetExpnsCode
        oSQLReq = oSQLReq.Replace("$[$38.1.0]", "'" & StrClean(pItemCode, False) & "'")
        oSQLReq = oSQLReq.Replace("@[FretNum]", pFretNum.ToString)
        oSQLReq = oSQLReq.Replace("$[@[Table12].CountryS]", "'" & StrClean(pCountryS, False) & "'")
        oSQLReq = oSQLReq.Replace("$[@[Table12].CountryB]", "'" & StrClean(pCountryB, False) & "'")
        oSQLReq = oSQLReq.Replace("$[@[Table].U_OPT1_EcoExclu]", "'" & IIf(pU_OPT1_EcoExclu, "Y", "N") & "'")
        oSQLReq = oSQLReq.Replace("$[@[Table].ObjType]", "'" & pObjType.ToString & "'")

        ' The single value returned by the query is converted with xVal to give the Integer
        ' result.
        Return xVal(GetSelect(oSQLReq))
    End Function

    ''' <summary>
    ''' Uses the same substitution scheme as GetFretCode, plus the document date and two numeric
    ''' form references fixed at 1. The final query text is logged at level 6 before it runs.
    ''' </summary>
    Public Shared Function GetUnitPrice(ByVal pItemCode As String, ByVal pFretNum As Integer, ByVal pDocDate As Date, ByVal pCountryS As String, ByVal pCountryB As String, ByVal pU_OPT1_EcoExclu As Boolean, ByVal pObjType As Integer) As Double

        Dim oSQLReq As String = My.Resources.resEcotaxes.FMS_GetUnitPrice
        oSQLReq = oSQLReq.Replace("$[$38.11.NUMBER]", "1")
        oSQLReq = oSQLReq.Replace("$[$38.213.NUMBER]", "1")
        oSQLReq = oSQLReq.Replace("$[$38.1.0]", "'" & StrClean(pItemCode, False) & "'")
        oSQLReq = oSQLReq.Replace("@[FretNum]", pFretNum.ToString)
        oSQLReq = oSQLReq.Replace("$[$10.0.DATE]", "'" & Date2Str(pDocDate) & "'")
        oSQLReq = oSQLReq.Replace("$[@[Table12].CountryS]", "'" & StrClean(pCountryS, False) & "'")
        oSQLReq = oSQLReq.Replace("$[@[Table12].CountryB]", "'" & StrClean(pCountryB, False) & "'")
        oSQLReq = oSQLReq.Replace("$[@[Table].U_OPT1_EcoExclu]", "'" & IIf(pU_OPT1_EcoExclu, "Y", "N") & "'")
        oSQLReq = oSQLReq.Replace("$[@[Table].ObjType]", "'" & pObjType.ToString & "'")

        AddLog("clsEcotaxe.GetUnitPrice : Requête : " & oSQLReq, 6)

        Return xVal(GetSelect(oSQLReq))
    End Function

    ''' <summary>
    ''' Multiplies the unit price by the quantity and rounds to two decimals. For example, 0.83 per
    ''' unit for 12 units gives 9.96. Math.Round with no mode rounds midpoints to even.
    ''' </summary>
    Public Shared Function GetAmount(ByVal pItemCode As String, ByVal pFretNum As Integer, ByVal pDocDate As Date, ByVal pCountryS As String, ByVal pCountryB As String, ByVal pU_OPT1_EcoExclu As Boolean, ByVal pQuantity As Double, ByVal pObjType As Integer) As Double
        Return Math.Round(GetUnitPrice(pItemCode, pFretNum, pDocDate, pCountryS, pCountryB, pU_OPT1_EcoExclu, pObjType) * pQuantity, 2)
    End Function

    ''' <summary>
    ''' Reads the business partner's ECVatGroup column.
    ''' </summary>
    Public Shared Function GetVatCode(ByVal pCardCode As String) As String

        Dim oSQLReq As String = "SELECT ""ECVatGroup"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(pCardCode, False) & "'"

        Return GetSelect(oSQLReq)
    End Function

    ''' <summary>
    ''' True only when the exclusion query, with its card-code token filled in, returns exactly "Y".
    ''' </summary>
    Public Shared Function CardCodeIsExclude(ByVal pCardCode As String) As Boolean

        Dim oSQLReq As String = My.Resources.resEcotaxes.FMS_CardIsExclusion
        oSQLReq = oSQLReq.Replace("$[$4.0.0]", "'" & StrClean(pCardCode, False) & "'")

        Return GetSelect(oSQLReq) = "Y"
    End Function

    ''' <summary>
    ''' ShowDialog blocks until the form closes, so ReturnValue is read only after the user has
    ''' answered.
    ''' </summary>
    Public Shared Function PromptEcotaxeManagement(ByVal pDBName As String) As en_EcotaxeManagement

        Dim oFrmPromptEcotaxeMngmt As New frmEcotaxePromptManagement(pDBName)
        oFrmPromptEcotaxeMngmt.ShowDialog()

        Return oFrmPromptEcotaxeMngmt.ReturnValue
    End Function

    ''' <summary>
    ''' Works on the company passed in rather than the shared one. The UDO is checked first, so a
    ''' company that has both the UDO and the OPT1_DEEE table reports Ecotaxe_UDO. Each metadata
    ''' object is released before returning.
    ''' </summary>
    Public Shared Function GetEcotaxeManagementInCompany(ByRef pComp As SAPbobsCOM.Company) As en_EcotaxeManagement

        AddLog("Vérification du système d'Ecotaxe ZalteRen embarqué dans la base", 6)

        Dim SBOUserObjectsMD As SAPbobsCOM.UserObjectsMD = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)

        AddLog("Vérification par présence de l'UDO """ & eridUDO_Ecotaxe & """", 6)

        If Not SBOUserObjectsMD.GetByKey(eridUDO_Ecotaxe) Then
            AddLog("L'UDO """ & eridUDO_Ecotaxe & """ n'existe pas => vérification par présence de l'UDT ""OPT1_DEEE""", 6)
            ObsaTix.Objets.ReleaseComObject(SBOUserObjectsMD)
            Dim SBOUserTablesMD As SAPbobsCOM.UserTablesMD = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            Dim bUDT As Boolean = SBOUserTablesMD.GetByKey("OPT1_DEEE")
            ObsaTix.Objets.ReleaseComObject(SBOUserTablesMD)
            If bUDT Then
                AddLog("L'UDT ""OPT1_DEEE"" existe => mode de gestion = " & en_EcotaxeManagement.DEEE_SORECOP_UDT.ToString, 6)
                Return en_EcotaxeManagement.DEEE_SORECOP_UDT
            Else
                AddLog("L'UDT ""OPT1_DEEE"" n'existe pas => nothing", 6)
                Return en_EcotaxeManagement.None
            End If
        Else
            AddLog("L'UDO """ & eridUDO_Ecotaxe & """ existe => mode de gestion = " & en_EcotaxeManagement.Ecotaxe_UDO.ToString, 6)
            ObsaTix.Objets.ReleaseComObject(SBOUserObjectsMD)
            Return en_EcotaxeManagement.Ecotaxe_UDO
        End If

    End Function

    ''' <summary>
    ''' Opens the form modally with the given connection, and returns once it closes.
    ''' </summary>
    Public Shared Sub ShowApplicationCountryParams(ByRef pADOcn As ADODB.Connection)
        Dim oFrmEcotaxeFretAppCountry As New frmEcotaxeFretApplicationCountry(pADOcn)
        oFrmEcotaxeFretAppCountry.ShowDialog()
    End Sub

    ''' <summary>
    ''' A code that is not numeric leaves oExpnsCode at 0, so the query looks up expense code 0
    ''' instead of failing. The value goes into the SQL as the parsed number, not as the caller's
    ''' text.
    ''' </summary>
    Public Shared Function GetVatCodeFromOEXD(ByVal pExpenseCode As String) As String

        Dim oExpnsCode As Long = 0
        Long.TryParse(pExpenseCode, oExpnsCode)

        Dim oSQLReq = "SELECT ""VatGroupI"" FROM OEXD WHERE ""ExpnsCode"" = " & oExpnsCode.ToString

        Return GetSelect(oSQLReq)
    End Function

#End Region

End Class
