' Reads and writes the general parameters kept in the general-parameters user table. Each
' read-only shared property queries one or a few columns on demand, so every access goes to the
' database and sees the latest saved values. Grouped settings come back as small parameter objects
' whose isDefined flag tells whether a row matched. The settings form is filled by
' LoadDataInFormDataSource, which creates the default row when the table is empty, and is saved by
' UpdateWithFormData using the same user data source names. The SQL login is written separately,
' with the password encrypted under PassKey.
Imports System.Reflection
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports LorriNo.SBOTools
Imports ObsaTix
Public Class clsParamGeneraux



    ''' <summary>
    ''' StrCrypt in UpdateSQLConnection and StrDecrypt in SQLParams both use this key, so a stored
    ''' password is decrypted with whatever key is current.
    ''' </summary>
    Public Const PassKey As String = "PASSKEY_PLACEHOLDER"

#Region "Table Definition"
    Private Const TableName As String = "@IXVINOR_PARAMGENERAUX"
    Private Const TableNameForSQL As String = """@IXVINOR_PARAMGENERAUX"""

#End Region


    ''' <summary>
    ''' Returns the level count only when U_RechercheAv is 'Y'. When the flag is off or no row
    ''' matches, the empty result becomes -1. The string is converted to Integer on return, so the
    ''' stored value must be numeric.
    ''' </summary>
    Public Shared ReadOnly Property NbNiveau As Integer
        Get
            Dim NbNiv As String = GetSelect("SELECT ""U_NbNiveau"" FROM " & TableNameForSQL & " WHERE ""U_RechercheAv"" = 'Y'")
            If NbNiv = "" Then NbNiv = "-1"
            Return NbNiv
        End Get
    End Property

    ''' <summary>
    ''' True only for the exact value 'Y'. Any other value, or no row, gives False.
    ''' </summary>
    Public Shared ReadOnly Property isManualDossier As Boolean
        Get
            Dim isManDoss As String = GetSelect("SELECT ""U_ManDoss"" FROM " & TableNameForSQL)
            Return (isManDoss = "Y")
        End Get
    End Property

    Public Shared ReadOnly Property CheminRPT As String
        Get
            Return GetSelect("SELECT ""U_CheminRPT"" FROM " & TableNameForSQL)
        End Get
    End Property

    Public Shared ReadOnly Property ASSVC_RECODZU As String
        Get
            Return GetSelect("SELECT ""U_ASSVC_RECODZU"" FROM " & TableNameForSQL)
        End Get
    End Property

    Public Shared ReadOnly Property ASSVCSQL As String
        Get
            ' The column is cast to NVARCHAR(4000) before COALESCE, so both NULL and empty text
            ' are excluded by the filter.
            Return GetSelect("SELECT ""U_ASSVCSQL"" FROM " & TableNameForSQL & " WHERE COALESCE(CAST(""U_ASSVCSQL"" AS NVARCHAR(4000)), '') <> ''")
        End Get
    End Property


    ''' <summary>
    ''' Builds a clsSQLParams from the stored login and the decrypted password. Login and Password
    ''' stay Nothing unless a row exists and both stored values are non-empty, so callers need to
    ''' check for Nothing before using them.
    ''' </summary>
    Friend Shared ReadOnly Property SQLParams As clsSQLParams
        Get
            Dim aRS As Recordset
            aRS = sbocomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            Try
                aRS.DoQuery("SELECT ""U_SQLLogin"", ""U_SQLPass"" FROM " & TableNameForSQL)
                Dim _sqlParams As New clsSQLParams
                If Not aRS.EoF And aRS.Fields.Item(0).Value <> "" And aRS.Fields.Item(1).Value <> "" Then
                    _sqlParams.Login = aRS.Fields.Item(0).Value
                    _sqlParams.Password = StrDecrypt(aRS.Fields.Item(1).Value, PassKey)
                End If
                ' The recordset is released on both the success path and the error path, before
                ' returning or rethrowing, so the COM object is not left for the garbage
                ' collector. The same pattern is used in every method below that opens a
                ' recordset.
                ObsaTix.Objets.ReleaseComObject(aRS)
                Return _sqlParams
            Catch ex As Exception
                ObsaTix.Objets.ReleaseComObject(aRS)
                Throw
            End Try
        End Get
    End Property


    ''' <summary>
    ''' SpecRegrZU, SpecRegrName and SpecRegrSQL are each read only when U_SpecRegrActif is 'Y'.
    ''' Turning that flag off makes all three come back as if they were unset.
    ''' </summary>
    Public Shared ReadOnly Property SpecRegrZU As String
        Get
            Return GetSelect("SELECT ""U_SpecRegrZU"" FROM " & TableNameForSQL & " WHERE ""U_SpecRegrActif"" = 'Y'")
        End Get
    End Property

    Public Shared ReadOnly Property SpecRegrName As String
        Get
            Return GetSelect("SELECT ""U_SpecRegrName"" FROM " & TableNameForSQL & " WHERE ""U_SpecRegrActif"" = 'Y'")
        End Get
    End Property


    Public Shared ReadOnly Property SpecRegrSQL As String
        Get
            Return GetSelect("SELECT ""U_SpecRegrSQL"" FROM " & TableNameForSQL & " WHERE ""U_SpecRegrActif"" = 'Y'")
        End Get
    End Property

    Public Shared ReadOnly Property RepScan As String
        Get
            ' The <> '' filter skips a row whose folder is empty. A NULL also fails the comparison
            ' in SQL, so it is skipped too.
            Return GetSelect("SELECT ""U_RepScan"" FROM " & TableNameForSQL & " WHERE ""U_RepScan"" <> ''")
        End Get
    End Property

    Public Shared ReadOnly Property SerieModele As String
        Get
            Return GetSelect("SELECT ""U_SerieModele"" FROM " & TableNameForSQL)
        End Get
    End Property

    ''' <summary>
    ''' TOP 1 limits the read to one row. Each Boolean is True only for 'Y'. When no row exists, the
    ''' flags stay False, Recode_prospect_SQL stays Nothing and isDefined stays False.
    ''' </summary>
    Public Shared ReadOnly Property AssistantValidationCommandeParams As clsAssistantValidationCommandeParams
        Get
            Dim aRs As Recordset
            aRs = sbocomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            Try
                aRs.DoQuery("SELECT TOP 1 ""U_ASSVC_BLKLID"", ""U_ASSVC_AUTOTYPE"", ""U_ASSVC_RECOD"", ""U_ASSVC_RECODSQL"" FROM " & TableNameForSQL)
                Dim _AssistantValidationCommandeParams As New clsAssistantValidationCommandeParams
                If aRs.EoF = False Then
                    _AssistantValidationCommandeParams.Bloque_commande_prospect = (aRs.Fields.Item("U_ASSVC_BLKLID").Value.ToString() = "Y")
                    ' U_ASSVC_AUTOTYPE sets Retype_prospect, and U_ASSVC_RECOD sets
                    ' Recode_prospect.
                    _AssistantValidationCommandeParams.Recode_prospect = (aRs.Fields.Item("U_ASSVC_RECOD").Value.ToString() = "Y")
                    _AssistantValidationCommandeParams.Retype_prospect = (aRs.Fields.Item("U_ASSVC_AUTOTYPE").Value.ToString() = "Y")
                    _AssistantValidationCommandeParams.Recode_prospect_SQL = aRs.Fields.Item("U_ASSVC_RECODSQL").Value.ToString()
                    _AssistantValidationCommandeParams.isDefined = True
                End If
                ObsaTix.Objets.ReleaseComObject(aRs)
                Return _AssistantValidationCommandeParams
            Catch ex As Exception
                ObsaTix.Objets.ReleaseComObject(aRs)
                Throw
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Follows the same pattern as AssistantValidationCommandeParams: each of the four flags is
    ''' True only for 'Y', and isDefined is set only when a row was found.
    ''' </summary>
    Public Shared ReadOnly Property DossiersParams As clsDossierParams
        Get
            Dim aRs As Recordset
            aRs = sbocomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            Try
                aRs.DoQuery("SELECT TOP 1 ""U_AchSto"", ""U_Frais"", ""U_ActClot"", ""U_ActCour"" FROM " & TableNameForSQL)
                Dim _dossiersParams As New clsDossierParams
                If aRs.EoF = False Then
                    _dossiersParams.AchSto = (aRs.Fields.Item("U_AchSto").Value = "Y")
                    _dossiersParams.Frais = (aRs.Fields.Item("U_Frais").Value = "Y")
                    _dossiersParams.ActClot = (aRs.Fields.Item("U_ActClot").Value = "Y")
                    _dossiersParams.ActCour = (aRs.Fields.Item("U_ActCour").Value = "Y")
                    _dossiersParams.isDefined = True
                End If
                ObsaTix.Objets.ReleaseComObject(aRs)
                Return _dossiersParams
            Catch ex As Exception
                ObsaTix.Objets.ReleaseComObject(aRs)
                Throw
            End Try
        End Get
    End Property


    ''' <summary>
    ''' This flag and MessageDossierHeaderToLines are True only when the stored value is exactly
    ''' 'Y'.
    ''' </summary>
    Public Shared ReadOnly Property isContoleVente As Boolean
        Get
            Return (GetSelect("SELECT ""U_CtrVente"" FROM " & TableNameForSQL) = "Y")
        End Get
    End Property

    Public Shared ReadOnly Property MessageDossierHeaderToLines As Boolean
        Get
            Return (GetSelect("SELECT ""U_MessH2L"" FROM " & TableNameForSQL) = "Y")
        End Get
    End Property

    ''' <summary>
    ''' Returns the margin values only when U_MargeISupA is 'Y'. Otherwise the object comes back
    ''' with isDefined False and both strings Nothing.
    ''' </summary>
    Public Shared ReadOnly Property MargeDossierParams As clsMargeDossierParams
        Get
            Dim aRs As Recordset
            aRs = sbocomp.GetBusinessObject(BoObjectTypes.BoRecordset)

            Try
                aRs.DoQuery("SELECT ""U_MargeISupN"", ""U_MargeISupR"" FROM " & TableNameForSQL & " WHERE ""U_MargeISupA"" = 'Y'")
                Dim _MargeDossierParams As New clsMargeDossierParams
                If aRs.EoF = False Then
                    ' The values are kept as the strings read from the row, with no numeric
                    ' conversion here.
                    _MargeDossierParams.MargeISupN = aRs.Fields.Item("U_MargeISupN").Value
                    _MargeDossierParams.MargeISupR = aRs.Fields.Item("U_MargeISupR").Value
                    _MargeDossierParams.isDefined = True
                End If
                ObsaTix.Objets.ReleaseComObject(aRs)
                Return _MargeDossierParams
            Catch ex As Exception
                ObsaTix.Objets.ReleaseComObject(aRs)
                Throw
            End Try

        End Get
    End Property

    Public Shared ReadOnly Property DefaultReg As String
        Get
            Return GetSelect("SELECT ""U_DefaultReg"" FROM " & TableNameForSQL)
        End Get
    End Property


    ''' <summary>
    ''' Writes every setting from the form's user data sources back in one UPDATE with no WHERE
    ''' clause, so every row in the table receives the same values. This relies on the table holding
    ''' only the row created by InsertDefaultParams. The data source names must match those filled
    ''' by LoadDataInFormDataSource.
    ''' </summary>
    Public Shared Sub UpdateWithFormData(ByVal pFormUID As String)
        Dim aRs As Recordset
        aRs = sbocomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Try
            With aRs
                ' Text values pass through StrClean and are quoted. U_NbNiveau and U_ValoConso are
                ' unquoted numbers built by SqlNumber. U_NbNiveau is read from the tNbNiv edit
                ' text, not from the NbNiv data source that LoadDataInFormDataSource fills.
                .DoQuery("UPDATE " & TableNameForSQL & _
                         "SET ""U_MessH2L"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("MessH2L").ValueEx) & "', " & _
                            """U_CtrVente"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CtrVente").ValueEx) & "'," & _
                            """U_RepScan"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("RepScan").ValueEx) & "'," & _
                            """U_AchSto"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ValAchSto").ValueEx) & "'," & _
                            """U_Frais"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ValFrais").ValueEx) & "'," & _
                            """U_ActClot"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ValActClot").ValueEx) & "'," & _
                            """U_ActCour"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ValActCour").ValueEx) & "'," & _
                            """U_DefaultReg"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("RegMethod").ValueEx) & "'," & _
                            """U_TimeRegr"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TimeMarge").ValueEx) & "'," & _
                            """U_SpecRegrActif"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("RegrActiv").ValueEx) & "'," & _
                            """U_SpecRegrName"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("RegrName").ValueEx) & "'," & _
                            """U_SpecRegrZU"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("RegrZU").ValueEx) & "'," & _
                            """U_SpecRegrSQL"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("RegrSQL").ValueEx) & "'," & _
                            """U_ASSVC_BLKLID"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("BlqPrspct").ValueEx) & "'," & _
                            """U_ASSVC_AUTOTYPE"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("UpdType").ValueEx) & "'," & _
                            """U_ASSVC_RECOD"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("UpdCode").ValueEx) & "'," & _
                            """U_ASSVC_RECODSQL"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("SQLRecod").ValueEx) & "'," & _
                            """U_ASSVC_RECODZU"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ZURecod").ValueEx) & "'," & _
                            """U_ASSVCSQL"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ASSVCSQL").ValueEx) & "'," & _
                            """U_MargeISupA"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("MargeISupA").ValueEx) & "'," & _
                            """U_MargeISupN"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("MargeISupN").ValueEx) & "'," & _
                            """U_MargeISupR"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("MargeISupR").ValueEx) & "'," & _
                            """U_RechercheAv"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("RechAv").ValueEx) & "'," & _
                            """U_CheminRPT"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CheminRpt").ValueEx) & "'," & _
                            """U_NbNiveau"" = " & SqlNumber(CType(SBOforms.Item(pFormUID).Items.Item("tNbNiv").Specific, EditText).String) & "," & _
                            """U_ValoConso"" = " & SqlNumber(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ValConso").ValueEx) & "," & _
                            """U_ManDoss""= '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ManDoss").ValueEx) & "'," & _
                            """U_SerieModele"" = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("SerieModel").ValueEx) & "'")
            End With
            ObsaTix.Objets.ReleaseComObject(aRs)
        Catch ex As Exception
            ObsaTix.Objets.ReleaseComObject(aRs)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Turns form text into a SQL numeric literal. Val reads the leading number and stops at the
    ''' first character it cannot parse, and the invariant culture keeps a dot as the decimal
    ''' separator whatever the regional settings. For example, "12.5" gives 12.5, "3,5" gives 3, and
    ''' "" or "abc" gives 0, so the UPDATE never receives an empty numeric value.
    ''' </summary>
    Private Shared Function SqlNumber(ByVal pValue As String) As String
        Return Val(pValue).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Stores the login, and the password encrypted with PassKey, in every row of the table.
    ''' SQLParams reverses the encryption with StrDecrypt. The encrypted text also passes through
    ''' StrClean before it is quoted.
    ''' </summary>
    Public Shared Sub UpdateSQLConnection(ByVal pLogin As String, ByVal pPassword As String)
        Dim aRs As Recordset
        aRs = sbocomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Try
            aRs.DoQuery("UPDATE " & TableNameForSQL & " SET ""U_SQLLogin"" = '" & StrClean(pLogin) & "' , ""U_SQLPass"" = '" & StrClean(StrCrypt(pPassword, PassKey)) & "'")
            ObsaTix.Objets.ReleaseComObject(aRs)
        Catch ex As Exception
            ObsaTix.Objets.ReleaseComObject(aRs)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Creates the parameter row with Code and Name '1', U_MessH2L 'Y', every other listed flag 'N'
    ''' and U_NbNiveau 1. Columns not listed are left to the table defaults. Within this class it is
    ''' called only from LoadDataInFormDataSource when the table is empty.
    ''' </summary>
    Private Shared Sub InsertDefaultParams()
        Dim aRs As Recordset
        aRs = sbocomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Try
            aRs.DoQuery("INSERT INTO " & TableNameForSQL & " (""Code"", ""Name"", ""U_MessH2L"", " & _
                                                             """U_CtrVente"", ""U_AchSto"", ""U_Frais"", " & _
                                                             """U_ActClot"", ""U_ActCour"", ""U_RechercheAv"", ""U_NbNiveau"") " & _
                                                             "VALUES ('1', '1', 'Y', 'N', 'N', 'N', 'N', 'N', 'N', 1)")
            ObsaTix.Objets.ReleaseComObject(aRs)
        Catch ex As Exception
            ObsaTix.Objets.ReleaseComObject(aRs)
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Copies the columns of the returned row into the form's user data sources, one source per
    ''' setting. When the table is empty, it inserts the default row and leaves the data sources
    ''' untouched, so the form keeps its own initial values on that opening. Exceptions are caught
    ''' and the recordset is released without rethrowing, so the caller sees no error.
    ''' </summary>
    Public Shared Sub LoadDataInFormDataSource(ByVal pFormUID As String)
        Dim strSQL As String = "SELECT * FROM " & TableNameForSQL
        Dim aRs As Recordset
        aRs = sbocomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Try
            aRs.DoQuery(strSQL)

            If Not aRs.EoF Then
                With SBOforms.Item(pFormUID).DataSources.UserDataSources
                    .Item("RepScan").ValueEx = aRs.Fields.Item("U_RepScan").Value
                    .Item("MessH2L").ValueEx = aRs.Fields.Item("U_MessH2L").Value
                    .Item("CtrVente").ValueEx = aRs.Fields.Item("U_CtrVente").Value
                    .Item("RechAv").ValueEx = aRs.Fields.Item("U_RechercheAV").Value
                    .Item("NbNiv").ValueEx = aRs.Fields.Item("U_NbNiveau").Value
                    .Item("CheminRpt").ValueEx = aRs.Fields.Item("U_CheminRpt").Value
                    .Item("ValAchSto").ValueEx = aRs.Fields.Item("U_AchSto").Value
                    .Item("ValFrais").ValueEx = aRs.Fields.Item("U_Frais").Value
                    .Item("ValActClot").ValueEx = aRs.Fields.Item("U_ActClot").Value
                    .Item("ValActCour").ValueEx = aRs.Fields.Item("U_ActCour").Value
                    .Item("RegMethod").ValueEx = aRs.Fields.Item("U_DefaultReg").Value
                    .Item("TimeMarge").ValueEx = aRs.Fields.Item("U_TimeRegr").Value
                    .Item("SerieModel").ValueEx = aRs.Fields.Item("U_SerieModele").Value
                    .Item("ValConso").ValueEx = aRs.Fields.Item("U_ValoConso").Value.ToString
                    .Item("ManDoss").ValueEx = aRs.Fields.Item("U_ManDoss").Value.ToString
                    .Item("RegrActiv").ValueEx = aRs.Fields.Item("U_SpecRegrActif").Value.ToString
                    .Item("RegrName").ValueEx = aRs.Fields.Item("U_SpecRegrName").Value.ToString
                    .Item("RegrZU").ValueEx = aRs.Fields.Item("U_SpecRegrZU").Value.ToString
                    .Item("RegrSQL").ValueEx = aRs.Fields.Item("U_SpecRegrSQL").Value.ToString
                    .Item("ASSVCSQL").ValueEx = aRs.Fields.Item("U_ASSVCSQL").Value.ToString
                    .Item("BlqPrspct").ValueEx = aRs.Fields.Item("U_ASSVC_BLKLID").Value.ToString
                    .Item("UpdType").ValueEx = aRs.Fields.Item("U_ASSVC_AUTOTYPE").Value.ToString
                    .Item("UpdCode").ValueEx = aRs.Fields.Item("U_ASSVC_RECOD").Value.ToString
                    .Item("SQLRecod").ValueEx = aRs.Fields.Item("U_ASSVC_RECODSQL").Value.ToString
                    .Item("ZURecod").ValueEx = aRs.Fields.Item("U_ASSVC_RECODZU").Value.ToString
                    .Item("MargeISupA").ValueEx = aRs.Fields.Item("U_MargeISupA").Value.ToString
                    .Item("MargeISupN").ValueEx = aRs.Fields.Item("U_MargeISupN").Value.ToString
                    .Item("MargeISupR").ValueEx = aRs.Fields.Item("U_MargeISupR").Value.ToString

                End With
            Else
                InsertDefaultParams()
            End If
            ObsaTix.Objets.ReleaseComObject(aRs)
        Catch ex As Exception
            ObsaTix.Objets.ReleaseComObject(aRs)
        End Try
    End Sub

    ''' <summary>
    ''' Returned by value from SQLParams. Both fields are Nothing when no credentials are stored.
    ''' </summary>
    Public Structure clsSQLParams
        Public Login As String
        Public Password As String
    End Structure

    ''' <summary>
    ''' Filled by DossiersParams. Each flag mirrors the 'Y'/'N' column of the same name with a U_
    ''' prefix.
    ''' </summary>
    Public Class clsDossierParams
        Inherits clsInheritsParams
        Public AchSto As Boolean
        Public Frais As Boolean
        Public ActClot As Boolean
        Public ActCour As Boolean
    End Class

    ''' <summary>
    ''' Filled by MargeDossierParams with the stored strings, not with parsed numbers.
    ''' </summary>
    Public Class clsMargeDossierParams
        Inherits clsInheritsParams
        Public MargeISupN As String
        Public MargeISupR As String
    End Class

    ''' <summary>
    ''' Filled by AssistantValidationCommandeParams from the U_ASSVC_ columns. Recode_prospect_SQL
    ''' is copied as text.
    ''' </summary>
    Public Class clsAssistantValidationCommandeParams
        Inherits clsInheritsParams
        Public Bloque_commande_prospect As Boolean
        Public Retype_prospect As Boolean
        Public Recode_prospect As Boolean
        Public Recode_prospect_SQL As String
    End Class

End Class
