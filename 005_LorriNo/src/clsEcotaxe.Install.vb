Partial Public Class clsEcotaxe

    Public Const eridUDO_Ecotaxe As String = "OPT1_ECOTAXE"

    ''' <summary>
    ''' Passe 1 : tables DEEE/SORECOP, tables de l'UDO et ZU d'exclusion ; passe 2 (après l'UDO) : règles d'ecotaxe des articles.
    ''' </summary>
    Public Shared Function CheckInstallUMD(ByVal pPass As Integer, ByVal pWinFormProgressBar As ProgressBar, ByVal pWinFormLabel As Label) As Boolean
        Dim oRet As Boolean = False
        For Each oFile As String In If(pPass = 1, {"ParamsStdO1_DEEE", "ParamsStdO1_SORECOP", "Ecotaxe_1"}, {"Ecotaxe_2"})
            oRet = oRet Or SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\Ecotaxe\" & oFile & ".o1umd", True, False, False, False, pWinFormProgressBar, pWinFormLabel)
        Next
        Return oRet
    End Function

    ''' <summary>
    ''' Etape 1 : l'UDO vide reçoit les règles des tables DEEE/SORECOP (le paramétrage standard si elles sont vides) ;
    ''' étape 2 : les articles sans règle d'ecotaxe reprennent leurs codes DEEE (règle 1) et SORECOP (règle 2).
    ''' </summary>
    Public Shared Sub SwitchParams(ByRef pADOcn As ADODB.Connection, ByVal pStep As Integer)
        If pStep = 2 Then
            pADOcn.Execute("UPDATE OITM SET ""U_OPT1_Eco1"" = ""U_OPT1_DEEE"" WHERE ""U_OPT1_Eco1"" IS NULL")
            pADOcn.Execute("UPDATE OITM SET ""U_OPT1_Eco2"" = ""U_OPT1_SORECOP"" WHERE ""U_OPT1_Eco2"" IS NULL")
            Return
        End If
        If GetSelect("SELECT COUNT(*) FROM ""@OPT1_ECOTAXE""") <> "0" Then Return

        Dim oGS As SAPbobsCOM.GeneralService = SBOcomp.GetCompanyService.GetGeneralService(eridUDO_Ecotaxe)
        For Each oType As ParamsStdO1.en_ParamStdO1Type In {ParamsStdO1.en_ParamStdO1Type.DEEE, ParamsStdO1.en_ParamStdO1Type.SORECOP}
            Dim oDEEE As Boolean = oType = ParamsStdO1.en_ParamStdO1Type.DEEE
            Dim oExpnsCode As Integer = 0
            Try
                oExpnsCode = ParamsStdO1.GetFretCode(oType)
            Catch ex As Exception
                ' Aucun frais n'est encore associé à cette taxe
            End Try
            If oDEEE Then CheckInstallDEEE(oGS, oExpnsCode) Else CheckInstallSORECOP(oGS, oExpnsCode)

            Dim oRS As ADODB.Recordset = pADOcn.Execute("SELECT * FROM ""@OPT1_" & oType.ToString & """")
            While Not oRS.EOF
                Dim oGD As SAPbobsCOM.GeneralData = oGS.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralData)
                For Each oField As String In {"Code", "Name", "U_Description", "U_PallierBas", "U_PallierHaut"}
                    GeneralDataSetProperty(oGD, oField, oRS.Fields(oField).Value)
                Next
                GeneralDataSetProperty(oGD, "U_Categorie", If(oDEEE, oRS.Fields("U_Categorie").Value, "SORECOP"))
                GeneralDataSetProperty(oGD, "U_Flux", If(oDEEE, oRS.Fields("U_Flux").Value, "SORECOP"))
                GeneralDataSetProperty(oGD, "U_ExpnsCode", oExpnsCode)
                Dim oLine As SAPbobsCOM.GeneralData = oGD.Child("OPT1_ECOTAXEL").Add()
                GeneralDataSetProperty(oLine, "U_TypePrix", oRS.Fields("U_TypePrix").Value)
                GeneralDataSetProperty(oLine, "U_MontantS", oRS.Fields("U_MontantS").Value)
                oGS.Add(oGD)
                oRS.MoveNext()
            End While
            oRS.Close()
        Next
    End Sub

    ''' <summary>
    ''' Fonction SQL Server OPT1_ECOTAXE_PRIX(article, règle, date) : montant unitaire d'une règle pour un article, pour les requêtes et les états.
    ''' </summary>
    Public Shared Sub CheckInstallSQL(ByRef pADOcn As ADODB.Connection)
        If ADO.FunctionExists(SBOcomp.CompanyDB, "OPT1_ECOTAXE_PRIX") Then Return
        pADOcn.Execute("CREATE FUNCTION ""OPT1_ECOTAXE_PRIX"" (@ItemCode NVARCHAR(50), @Code NVARCHAR(50), @DocDate DATETIME) RETURNS NUMERIC(19, 6) AS BEGIN RETURN (" &
                       "SELECT TOP 1 L.""U_MontantS"" * CASE L.""U_TypePrix"" WHEN 'Fixe' THEN 1 WHEN 'Poids' THEN I.""BWeight1"" ELSE I.""U_OPT1_CAP_STOCKAGE"" END " &
                       "FROM OITM I, ""@OPT1_ECOTAXEL"" L WHERE I.""ItemCode"" = @ItemCode AND L.""Code"" = @Code AND (L.""U_DateDebut"" IS NULL OR L.""U_DateDebut"" <= @DocDate) " &
                       "ORDER BY L.""U_DateDebut"" DESC) END")
    End Sub

End Class
