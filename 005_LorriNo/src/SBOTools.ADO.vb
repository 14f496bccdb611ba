' Groups database-side helpers for a Business One add-on. The nested ADO class runs catalog
' lookups and schema changes on the shared connection ADOcnSBO, calling VerifCnx before each use.
' It branches on IsB1HVersion between the PUBLIC catalog views with FROM DUMMY and the SQL Server
' sys.objects and INFORMATION_SCHEMA views. ParamsStdO1 creates the DEEE and SORECOP user tables
' from metadata files, seeds them from tab-separated files beside the executable, and prices items
' by joining those tables to OITM. The pricing queries read @OPT1_DEEE and @OPT1_SORECOP, so the
' installers must have created them first. The rest holds a debug round trip on a user field and
' shared constant sets.
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports SAPbobsCOM
Imports ObsaTix


Partial Public Class SBOTools

    Partial Public Class ADO

        ''' <summary>
        ''' Escapes a value for a single-quoted SQL literal by doubling each apostrophe, e.g. O'Neil
        ''' becomes O''Neil, so the literal cannot end early.
        ''' </summary>
        Private Shared Function QuoteSqlValue(ByVal pValue As String) As String
            Return Replace(pValue, "'", "''")
        End Function

        ''' <summary>
        ''' Escapes a name for a double-quoted identifier by doubling each double quote, e.g. my"db
        ''' becomes my""db, before it is spliced between the quotes that both dialects accept.
        ''' </summary>
        Private Shared Function QuoteSqlName(ByVal pValue As String) As String
            Return Replace(pValue, """", """""")
        End Function

        ''' <summary>
        ''' Reports whether a view exists by asking the catalog for any matching row; only the
        ''' presence of a first row matters, which is why the query selects the constant 1.
        ''' </summary>
        Public Shared Function ViewExists(ByVal pDataBaseName As String, ByVal pViewName As String) As Boolean

			Dim sql As String
            Dim rs As New ADODB.Recordset
			Dim res As Boolean

            ' VerifCnx runs before the shared connection ADOcnSBO is used; every catalog method
            ' below repeats this call first.
            VerifCnx()
            sql = "select 1 from "
            ' In the IsB1HVersion branch the lookup filters on both object name and schema, so
            ' pDataBaseName is the schema searched.
            If IsB1HVersion Then
                sql &= "public.objects where object_name = '" & QuoteSqlValue(pViewName) & "' " &
                        " and Schema_Name='" & QuoteSqlValue(pDataBaseName) & "' "
                sql &= " and Object_type ='VIEW'"
            Else
                ' The sys.objects branch matches by name and type code V only; pDataBaseName is
                ' not used, so the search runs in whatever database the connection currently
                ' points at.
                sql = sql & "sys.objects where name = '" & QuoteSqlValue(pViewName) & "'  "
                sql &= " and type ='V'"
            End If
            rs.Open(sql, ADOcnSBO)
            ' EOF right after Open means no row matched, so Not EOF is the existence flag; the
            ' recordset is closed before returning so no cursor stays open on the shared
            ' connection.
            res = Not rs.EOF
            rs.Close()
			Return res
        End Function

        ''' <summary>
        ''' Same pattern as ViewExists for stored procedures: object type PROCEDURE in the public
        ''' catalog, type code P in sys.objects.
        ''' </summary>
        Public Shared Function ProcExists(ByVal pDataBaseName As String, ByVal pProcName As String) As Boolean

            Dim sql As String
            Dim rs As New ADODB.Recordset

            Dim res As Boolean
            VerifCnx()
			sql = "select 1 from "
			If IsB1HVersion Then
                sql &= "public.objects where object_name = '" & QuoteSqlValue(pProcName) & "' " &
                        " and Schema_Name='" & QuoteSqlValue(pDataBaseName) & "' "
                sql &= " and Object_type ='PROCEDURE' "
            Else
                sql = sql & "sys.objects where name = '" & QuoteSqlValue(pProcName) & "'  "
                sql &= " and type ='P' "
            End If

            rs.Open(sql, ADOcnSBO)

            res = Not rs.EOF
            rs.Close()
            Return res
        End Function

        ''' <summary>
        ''' On SQL Server three type codes are accepted, IF inline table-valued, FN scalar and TF
        ''' multi-statement table-valued, so any kind of user function counts as found.
        ''' </summary>
        Public Shared Function FunctionExists(ByVal pDataBaseName As String, ByVal pProcName As String) As Boolean

            Dim sql As String
            Dim rs As New ADODB.Recordset
            Dim res As Boolean
            VerifCnx()
			sql = "select 1 from "
			If IsB1HVersion Then
                sql &= "public.objects where object_name = '" & QuoteSqlValue(pProcName) & "' " &
                        " and Schema_Name='" & QuoteSqlValue(pDataBaseName) & "' "
                sql &= " and Object_type ='FUNCTION' "
            Else
                sql = sql & "sys.objects where name = '" & QuoteSqlValue(pProcName) & "'  "
                sql &= " and type  in ('IF','FN','TF')"
            End If

            rs.Open(sql, ADOcnSBO)

            res = Not rs.EOF
            rs.Close()
            Return res
        End Function
        ''' <summary>
        ''' In the SQL Server branch TT is the sys.objects type code of a user-defined table type;
        ''' the public-catalog branch filters on object type TABLE.
        ''' </summary>
        Public Shared Function TableTypeExists(ByVal pDataBaseName As String, ByVal pTableTypeName As String) As Boolean

            Dim sql As String
            Dim rs As New ADODB.Recordset


            Dim res As Boolean
            VerifCnx()
            sql = "select 1 from "
            If IsB1HVersion Then
                sql &= "public.objects where object_name = '" & QuoteSqlValue(pTableTypeName) & "' " &
                        " and Schema_Name='" & QuoteSqlValue(pDataBaseName) & "' "
                sql &= " and Object_type ='TABLE' "
            Else
                sql = sql & "sys.objects where name = '" & QuoteSqlValue(pTableTypeName) & "'  "
                sql &= " and  type ='TT' "
            End If

            rs.Open(sql, ADOcnSBO)

            res = Not rs.EOF
            rs.Close()
            Return res
        End Function


#Region "Tables"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie l'existence d'une table Add'ON
        ''' </summary>
        ''' <param name="pDataBaseName">Nom de la base</param>
        ''' <param name="pTableName">Nom de la table à tester</param>
        ''' -----------------------------------------------------------------------------
        Public Shared Function TableExists(ByVal pDataBaseName As String, ByVal pTableName As String)

            ' Unlike the object checks above, both branches are scoped to pDataBaseName: through
            ' the schema column of PUBLIC.TABLES, or through the three-part name
            ' "db".INFORMATION_SCHEMA.TABLES with the database quoted as an identifier.
            Dim res As Boolean
            Dim rs As New ADODB.Recordset

            VerifCnx()

            If IsB1HVersion Then
                rs.Open("SELECT 1 FROM PUBLIC.TABLES WHERE SCHEMA_NAME='" & QuoteSqlValue(pDataBaseName) & "' AND TABLE_NAME='" & QuoteSqlValue(pTableName) & "'", ADOcnSBO)
            Else
                rs.Open("SELECT 1 FROM """ & QuoteSqlName(pDataBaseName) & """.INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='" & QuoteSqlValue(pTableName) & "'", ADOcnSBO)
            End If

            res = Not rs.EOF

            rs.Close()

            Return res

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie l'existence d'une colonne
        ''' </summary>
        ''' <param name="pDataBaseName">Nom de la base</param>
        ''' <param name="pTableName">Nom de la table</param>
        ''' <param name="pColumnName">Nom de la colonne à tester</param>
        ''' -----------------------------------------------------------------------------
        Public Shared Function ColumnExists(ByVal pDataBaseName As String, ByVal pTableName As String, ByVal pColumnName As String) As Boolean

            Dim res As Boolean
            Dim rs As New ADODB.Recordset

            VerifCnx()

            If IsB1HVersion Then
                ' Database and table names are escaped with QuoteSqlValue while the column name
                ' goes through StrClean; a match needs schema, table and column all equal.
                rs.Open("SELECT 1 FROM PUBLIC.TABLE_COLUMNS WHERE SCHEMA_NAME='" & QuoteSqlValue(pDataBaseName) & "' AND TABLE_NAME='" & QuoteSqlValue(pTableName) & "' AND COLUMN_NAME='" & StrClean(pColumnName) & "'", ADOcnSBO)
            Else
                rs.Open("SELECT 1 FROM """ & QuoteSqlName(pDataBaseName) & """.INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='" & QuoteSqlValue(pTableName) & "' AND COLUMN_NAME='" & StrClean(pColumnName) & "'", ADOcnSBO)
            End If

            res = Not rs.EOF

            rs.Close()

            Return res

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Récupère les informations d'une colonne
        ''' </summary>
        ''' <param name="pDataBaseName">Nom de la base</param>
        ''' <param name="pTableName">Nom de la table</param>
        ''' <param name="pColumnName">Nom de la colonne à tester</param>
        ''' -----------------------------------------------------------------------------
        Public Shared Function GetColumnInfos(ByVal pDataBaseName As String, ByVal pTableName As String, ByVal pColumnName As String) As ADODB.Recordset

            ' The recordset is returned still open, so the caller reads its fields and must close
            ' it; an empty recordset means the column was not found.
            Dim rs As New ADODB.Recordset

            VerifCnx()

            If IsB1HVersion Then
                ' Columns are aliased to the INFORMATION_SCHEMA names, so callers read DATA_TYPE,
                ' CHARACTER_MAXIMUM_LENGTH, NUMERIC_PRECISION and NUMERIC_SCALE whichever branch
                ' ran; LENGTH feeds both the length and the precision alias.
                rs.Open("SELECT DATA_TYPE_NAME AS DATA_TYPE, LENGTH AS CHARACTER_MAXIMUM_LENGTH, LENGTH AS  NUMERIC_PRECISION, SCALE AS NUMERIC_SCALE FROM PUBLIC.TABLE_COLUMNS WHERE SCHEMA_NAME='" & QuoteSqlValue(pDataBaseName) & "' AND TABLE_NAME='" & QuoteSqlValue(pTableName) & "' AND COLUMN_NAME='" & StrClean(pColumnName) & "'", ADOcnSBO)
            Else
                rs.Open("SELECT DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, NUMERIC_PRECISION, NUMERIC_SCALE FROM """ & QuoteSqlName(pDataBaseName) & """.INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='" & QuoteSqlValue(pTableName) & "' AND COLUMN_NAME='" & StrClean(pColumnName) & "'", ADOcnSBO)
            End If

            Return rs

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Ajoute une colonne dans une table SAP
        ''' </summary>
        ''' <param name="pDataBaseName">Nom de la base</param>
        ''' <param name="pTableName">Nom de la table</param>
        ''' <param name="pColumnName">Nom de la colonne à ajouter</param>
        ''' <param name="pType">Type SQL de la colonne</param>
        ''' -----------------------------------------------------------------------------
        Public Shared Sub AddColumn(ByVal pDataBaseName As String, ByVal pTableName As String, ByVal pColumnName As String, ByVal pType As String)

            VerifCnx()

            ' pType is appended verbatim after the quoted column name, so it must be a complete
            ' type clause such as NVARCHAR(50) NULL.
            Dim SqlAlterTable As String
            If IsB1HVersion Then
                ' Example: database SBO, table OITM, column U_X and type NVARCHAR(50) give ALTER
                ' TABLE "SBO"."OITM" ADD ( "U_X" NVARCHAR(50)), with the column inside parentheses
                ' as this dialect requires.
                SqlAlterTable = "ALTER TABLE """ & QuoteSqlName(pDataBaseName) & """.""" & QuoteSqlName(pTableName) & """ ADD ( """ & QuoteSqlName(pColumnName) & """ " & pType & ")"
            Else
                ' The same input gives ALTER TABLE "SBO".."OITM" ADD "U_X" NVARCHAR(50); the empty
                ' middle part of db..table leaves the schema to the server default.
                SqlAlterTable = "ALTER TABLE """ & QuoteSqlName(pDataBaseName) & """..""" & QuoteSqlName(pTableName) & """ ADD """ & QuoteSqlName(pColumnName) & """ " & pType
            End If
            ADOcnSBO.Execute(SqlAlterTable)
        End Sub

#End Region

        ''' <summary>
        ''' Renvoi le nombre d'enrg du recordset
        ''' </summary>
        Public Shared Function GetRecordCount(ByVal pTb As ADODB.Recordset) As Integer
            ' ADO reports -1 for RecordCount when the cursor cannot supply a count, e.g. a
            ' forward-only cursor; any other value is returned as is.
            GetRecordCount = pTb.RecordCount
            If GetRecordCount = -1 Then
                VerifCnx()
                ' The recordset's own Source text is wrapped as a derived table aliased v and
                ' counted, e.g. SELECT * FROM OITM becomes SELECT COUNT(*) FROM (SELECT * FROM
                ' OITM)v. This runs the query again, so the count reflects the data at that
                ' moment.
                Dim SqlCount As String = "SELECT COUNT(*) FROM (" + pTb.Source + ")v"
                Dim rstRowCount As New ADODB.Recordset
                rstRowCount.Open(SqlCount, ADOcnSBO)
                GetRecordCount = rstRowCount.Fields(0).Value
                rstRowCount.Close()
            End If
        End Function
    End Class

    ''' <summary>
    ''' The installers create the DEEE and SORECOP parameter tables and seed them; the price methods
    ''' read those tables joined to the item master.
    ''' </summary>
    Public Class ParamsStdO1
        ''' <summary>
        ''' Member names double as data: GetFretCode sends pType.ToString, i.e. DEEE or SORECOP,
        ''' which are the valid values the installers add to the OEXD field OPT1_TAX.
        ''' </summary>
        Public Enum en_ParamStdO1Type
            DEEE = 0
            SORECOP = 1
        End Enum

        ''' <summary>
        ''' Installe le paramétrage DEEE/SORECOP ou Ecotaxe selon le mode de gestion
        ''' </summary>
        ''' <param name="pPromptforSelection">Demander le mode de gestion à l'utilisateur</param>
        ''' <param name="pmodeInstal">Mode de gestion à installer</param>
        ''' <param name="pForceInstall">Forcer l'installation</param>
        ''' <returns>True si une installation a eu lieu</returns>
        Public Shared Function CheckInstall_DEEESORECOP_OR_ECOTAXEV2(ByVal pPromptforSelection As Boolean, ByVal pmodeInstal As clsEcotaxe.en_EcotaxeManagement, Optional ByVal pForceInstall As Boolean = False) As Boolean
            ' Starts from the caller's mode, which is replaced only when pPromptforSelection is
            ' set.
            Dim modeInstal As clsEcotaxe.en_EcotaxeManagement = pmodeInstal
            Dim res As Boolean

            If pPromptforSelection Then
                ' The mode already set on the company is read first; when it is Ecotaxe_UDO the
                ' user is not asked again.
                modeInstal = clsEcotaxe.GetEcotaxeManagementInCompany(SBOCOMP)
                If modeInstal <> clsEcotaxe.en_EcotaxeManagement.Ecotaxe_UDO Then
                    Try
                        ' Any exception from the prompt is swallowed, and modeInstal keeps the
                        ' company mode read just above.
                        modeInstal = clsEcotaxe.PromptEcotaxeManagement(SBOCOMP.CompanyDB)
                    Catch ex As Exception
                    End Try
                End If
            End If

            ' VB Or does not short-circuit, so in the DEEE_SORECOP_UDT case both installers run
            ' even if the first returns True; any other mode installs nothing and returns False.
            res = False
            Select Case modeInstal
                Case clsEcotaxe.en_EcotaxeManagement.Ecotaxe_UDO
                    res = res Or clsEcotaxe.CheckInstall(pForceInstall)
                Case clsEcotaxe.en_EcotaxeManagement.DEEE_SORECOP_UDT
                    res = res Or CheckInstallDEEE()
                    res = res Or CheckInstallSORECOP()
            End Select

            Return res
        End Function

        ''' <summary>
        ''' Installe le paramétrage standard de la DEEE
        ''' </summary>
        ''' <returns>True si une installation a eu lieu</returns>
        Public Shared Function CheckInstallDEEE() As Boolean
            Dim res As Boolean = False
            Dim nbLines As Integer
            Dim fileContent, line As String
            Dim values() As String
            Dim reader As IO.StringReader
            Dim table As SAPbobsCOM.UserTable

            Try
                ' Creates the tables and fields described by the .o1umd file, then adds DEEE as a
                ' valid value of OEXD.OPT1_TAX; res is True if either step reports a change.
                res = CheckInstall(My.Application.Info.DirectoryPath & "\ParamsStdO1_DEEE.o1umd", True, False, False, False, Nothing, Nothing)
                res = res Or DI.UserFields.AddValidValue("OEXD", "OPT1_TAX", "DEEE", "DEEE")
                ' Seeding happens only while @OPT1_DEEE has no rows, so running the installer
                ' again never duplicates or overwrites existing lines.
                nbLines = CInt(GetSelect("SELECT COUNT(""Code"") FROM ""@OPT1_DEEE"""))
                If nbLines = 0 Then
                    table = SBOCOMP.UserTables.Item("OPT1_DEEE")
                    fileContent = FileRead(My.Application.Info.DirectoryPath & "\ParamsStdO1_DEEE.csv", False, True, Nothing, True)
                    reader = New IO.StringReader(fileContent)
                    ' The first line of the seed file is a header and is discarded; the second is
                    ' the first data line.
                    line = reader.ReadLine
                    line = reader.ReadLine
                    values = line.Split(ControlChars.Tab)
                    ' Columns map by position: 0 Code, 1 Name, then Description, PallierBas,
                    ' PallierHaut, TypePrix, MontantS, Categorie and Flux. The loop stops at a
                    ' blank line or at the end of the text.
                    While line <> ""
                        table.Code = values(0)
                        table.Name = values(1)
                        table.UserFields.Fields.Item("U_Description").Value = values(2)
                        table.UserFields.Fields.Item("U_PallierBas").Value = values(3)
                        table.UserFields.Fields.Item("U_PallierHaut").Value = values(4)
                        table.UserFields.Fields.Item("U_TypePrix").Value = values(5)
                        table.UserFields.Fields.Item("U_MontantS").Value = values(6)
                        table.UserFields.Fields.Item("U_Categorie").Value = values(7)
                        table.UserFields.Fields.Item("U_Flux").Value = values(8)
                        ' Add returns non-zero on failure; the COM object is released before
                        ' throwing, and the message carries the offending line and the company's
                        ' last error text.
                        If table.Add <> 0 Then
                            ObsaTix.Objets.ReleaseComObject(table)
                            Throw New Exception("Erreur lors de l'ajout de la ligne suivante dans la table 'OPT1_DEEE' : '" & line & "'" & vbCrLf & "Avec le message suivant : " & SBOCOMP.GetLastErrorDescription)
                        End If
                        line = reader.ReadLine
                        If line Is Nothing Then
                            Exit While
                        End If
                        values = line.Split(ControlChars.Tab)
                    End While
                    ' Reaching this point means every data line was added, so res becomes True
                    ' whatever the metadata step returned.
                    ObsaTix.Objets.ReleaseComObject(table)
                    res = True
                End If
            Catch ex As Exception
                ' Any failure, including from the metadata step, is rethrown with the original
                ' kept as InnerException.
                Throw New Exception("Erreur lors de l'installation du paramétrage standard ZalteRen de la DEEE via le message suivant : " & ex.Message, ex)
            End Try

            Return res
        End Function

        ''' <summary>
        ''' Permet de trouver le code taxe manager en fonction du type de declaration
        ''' </summary>
        ''' <param name="pType">Type de la declaration OPT1</param>
        ''' <returns>ExpnsCode</returns>
        Public Shared Function GetFretCode(ByVal pType As en_ParamStdO1Type) As Integer
            ' TOP 1 keeps a single expense code when several OEXD rows carry the same tag.
            Return GetSelect("SELECT TOP 1 ""ExpnsCode"" FROM ""OEXD"" WHERE ""U_OPT1_TAX"" = '" & pType.ToString & "'")
        End Function

        ''' <summary>
        ''' Calcule le montant de DEEE pour un article donnée ET UNITAIRE
        ''' </summary>
        ''' <param name="pItemCode">String Code article</param>
        ''' <returns>Montant de la DEEE</returns>
        Public Shared Function GetDEEEPriceForItm(ByVal pItemCode As String) As Double

            ' Fixe rows give U_MontantS as is, with a null amount read as 0. Any other TypePrix
            ' multiplies the amount by the item's BWeight1, e.g. 0.25 × 4 = 1. Through the LEFT
            ' JOIN, an item with no DEEE code falls into the ELSE branch and yields null.
            Dim SQL As String = "SELECT " _
                              & "CASE WHEN ""deee"".""U_TypePrix"" = 'Fixe' " _
                              & "THEN CAST(COALESCE(""deee"".""U_MontantS"", 0) AS DECIMAL(19, 6)) " _
                              & "ELSE ""deee"".""U_MontantS"" * ""art"".""BWeight1"" " _
                              & "END " _
                              & " FROM ""OITM"" ""art"" LEFT JOIN ""@OPT1_DEEE"" ""deee"" ON ""deee"".""Code"" = ""art"".""U_OPT1_DEEE""" _
                              & " WHERE ""art"".""ItemCode"" = '" & StrClean(pItemCode) & "' UNION ALL SELECT 0"

            ' UNION ALL SELECT 0 adds a zero row so the query returns a row even when the item
            ' code matches nothing; the IsB1HVersion server needs FROM DUMMY on that bare select.
            If IsB1HVersion Then
                SQL &= " FROM DUMMY"
            End If

            Return xVal(GetSelect(SQL))

        End Function

        ''' <summary>
        ''' Calcule le montant de DEEE pour un article donnée et une quantité donnée
        ''' </summary>
        ''' <param name="pItemCode">String Code article</param>
        ''' <param name="pQuantity">Double Quantité de l'article</param>
        ''' <returns>Montant DEEE total</returns>
        Public Shared Function GetDEEEAmountForItm(ByVal pItemCode As String, ByVal pQuantity As Double) As Double

            ' The unit amount is multiplied before the product is rounded to two decimals, e.g.
            ' 0.333333 × 3 = 0.999999 gives 1.00; Math.Round uses banker's rounding by default, so
            ' an exact 0.125 becomes 0.12.
            Return Math.Round(GetDEEEPriceForItm(pItemCode) * pQuantity, 2)

        End Function

        ' ########### SORECOP

        ''' <summary>
        ''' Installe le paramétrage standard de la SORECOP
        ''' </summary>
        ''' <returns>True si une installation a eu lieu</returns>
        Public Shared Function CheckInstallSORECOP() As Boolean
            Dim res As Boolean = False
            Dim nbLines As Integer
            Dim fileContent, line As String
            Dim values() As String
            Dim reader As IO.StringReader
            Dim table As SAPbobsCOM.UserTable

            Try
                ' Same flow as CheckInstallDEEE, with the SORECOP metadata file, the SORECOP valid
                ' value and the SORECOP seed file.
                res = CheckInstall(My.Application.Info.DirectoryPath & "\ParamsStdO1_SORECOP.o1umd", True, False, False, False, Nothing, Nothing)
                res = res Or DI.UserFields.AddValidValue("OEXD", "OPT1_TAX", "SORECOP", "SORECOP")
                nbLines = CInt(GetSelect("SELECT COUNT(""Code"") FROM ""@OPT1_SORECOP"""))
                If nbLines = 0 Then
                    table = SBOCOMP.UserTables.Item("OPT1_SORECOP")
                    fileContent = FileRead(My.Application.Info.DirectoryPath & "\ParamsStdO1_SORECOP.csv", False, True, Nothing, True)
                    reader = New IO.StringReader(fileContent)
                    line = reader.ReadLine
                    line = reader.ReadLine
                    values = line.Split(ControlChars.Tab)
                    While line <> ""
                        ' SORECOP lines hold seven columns, Code, Name, Description, PallierBas,
                        ' PallierHaut, TypePrix and MontantS; there is no Categorie or Flux.
                        table.Code = values(0)
                        table.Name = values(1)
                        table.UserFields.Fields.Item("U_Description").Value = values(2)
                        table.UserFields.Fields.Item("U_PallierBas").Value = values(3)
                        table.UserFields.Fields.Item("U_PallierHaut").Value = values(4)
                        table.UserFields.Fields.Item("U_TypePrix").Value = values(5)
                        table.UserFields.Fields.Item("U_MontantS").Value = values(6)
                        If table.Add <> 0 Then
                            ObsaTix.Objets.ReleaseComObject(table)
                            Throw New Exception("Erreur lors de l'ajout de la ligne suivante dans la table 'OPT1_SORECOP' : '" & line & "'" & vbCrLf & "Avec le message suivant : " & SBOCOMP.GetLastErrorDescription)
                        End If
                        line = reader.ReadLine
                        If line Is Nothing Then
                            Exit While
                        End If
                        values = line.Split(ControlChars.Tab)
                    End While
                    ObsaTix.Objets.ReleaseComObject(table)
                    res = True
                End If
            Catch ex As Exception
                Throw New Exception("Erreur lors de l'installation du paramétrage standard ZalteRen de la SORECOP via le message suivant : " & ex.Message, ex)
            End Try

            Return res
        End Function

        ''' <summary>
        ''' Calcule le montant de SORECOP pour un article donnée ET UNITAIRE
        ''' </summary>
        ''' <param name="pItemCode">String Code article</param>
        ''' <returns>Montant de la SORECOP</returns>
        Public Shared Function GetSORECOPPriceForItm(ByVal pItemCode As String) As Double

            ' Non-fixed amounts are multiplied by the item's U_OPT1_CAP_STOCKAGE instead of its
            ' weight, e.g. 0.1 × 32 = 3.2.
            Dim SQL As String = "SELECT " _
                              & "CASE WHEN ""sorecop"".""U_TypePrix"" = 'Fixe' " _
                              & "THEN CAST(COALESCE(""sorecop"".""U_MontantS"", 0) AS DECIMAL(19, 6)) " _
                              & "ELSE ""sorecop"".""U_MontantS"" * ""art"".""U_OPT1_CAP_STOCKAGE"" " _
                              & "END " _
                              & " FROM ""OITM"" ""art"" LEFT JOIN ""@OPT1_SORECOP"" ""sorecop"" ON ""sorecop"".""Code"" = ""art"".""U_OPT1_SORECOP""" _
                              & " WHERE ""art"".""ItemCode"" = '" & StrClean(pItemCode) & "' UNION ALL SELECT 0"

            ' As for DEEE, the trailing zero row needs FROM DUMMY on the IsB1HVersion server.
            If IsB1HVersion Then
                SQL &= " FROM DUMMY"
            End If

            Return xVal(GetSelect(SQL))

        End Function

        ''' <summary>
        ''' Calcule le montant de SORECOP pour un article donnée et une quantité donnée
        ''' </summary>
        ''' <param name="pItemCode">String Code article</param>
        ''' <param name="pQuantity">Double Quantité de l'article</param>
        ''' <returns>Montant SORECOP total</returns>
        Public Shared Function GetSORECOPAmountForItm(ByVal pItemCode As String, ByVal pQuantity As Double) As Double

            ' Rounded to two decimals after multiplying, as in GetDEEEAmountForItm.
            Return Math.Round(GetSORECOPPriceForItm(pItemCode) * pQuantity, 2)

        End Function

    End Class

    Public Class DebugHelper

        ''' <summary>
        ''' Round trip on user-field metadata: creates the field OPT1_SBOT_TSTZU on ORDR if it is
        ''' missing, then finds its FieldID in CUFD and removes it. pTag only labels the error
        ''' messages so that separate calls can be told apart.
        ''' </summary>
        Public Shared Sub TestRefCount(Optional ByVal pTag As String = "")
            ' cuf is released on both the normal and the error path, and on the error path this
            ' happens before the exception is rethrown.
            Dim cuf As SAPbobsCOM.UserFieldsMD = SBOCOMP.GetBusinessObject(BoObjectTypes.oUserFields)
            Try
                Dim ZUID As String

                If Not UDFExists("ORDR", "OPT1_SBOT_TSTZU") Then
                    cuf.TableName = "ORDR"
                    cuf.Name = "OPT1_SBOT_TSTZU"
                    cuf.Description = "ZU test temporaire"
                    cuf.Size = 1
                    cuf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                    cuf.ValidValues.Value = "Y"
                    cuf.ValidValues.Description = "Oui"
                    cuf.ValidValues.Add()
                    cuf.ValidValues.Value = "N"
                    cuf.ValidValues.Description = "Non"
                    cuf.Mandatory = BoYesNoEnum.tYES
                    ' Y is the default value because the field is declared mandatory.
                    cuf.DefaultValue = "Y"
                    If cuf.Add <> 0 Then
                        Throw New Exception("Creation ZU test impossible (" & pTag & ") : " & SBOCOMP.GetLastErrorDescription)
                    End If
                End If

                ' An empty result means no CUFD row matched the table and alias, so there is
                ' nothing to remove.
                ZUID = GetSelect("SELECT FieldID FROM CUFD WHERE TableID='ORDR' AND AliasID='OPT1_SBOT_TSTZU'")
                If ZUID = "" Then
                    Throw New Exception("Suppression ZU test impossible (" & pTag & ") : ZU introuvable")
                Else
                    ' GetByKey loads the field by table name and numeric FieldID; Remove runs only
                    ' when that load succeeded.
                    If cuf.GetByKey("ORDR", CInt(ZUID)) Then
                        If cuf.Remove <> 0 Then
                            Throw New Exception("Suppression ZU test impossible (" & pTag & ") : " & SBOCOMP.GetLastErrorDescription)
                        End If
                    Else
                        Throw New Exception("Suppression ZU test impossible (" & pTag & ") : chargement ZU impossible")
                    End If
                End If
            Catch ex As Exception
                ObsaTix.Objets.ReleaseComObject(cuf)
                ' Throw without an argument rethrows the original exception with its stack trace
                ' intact.
                Throw
            End Try
            ObsaTix.Objets.ReleaseComObject(cuf)
        End Sub

    End Class

    ''' <summary>
    ''' Logging levels ordered numerically from 0 (none) to 3 (all).
    ''' </summary>
    Public Enum EnumLogType
        LogNone = 0
        LogError = 1
        LogWarningAndError = 2
        LogAll = 3
    End Enum

    ''' <summary>
    ''' All values are string constants, so they compare directly with string form types; EnumNew is
    ''' the only instance member.
    ''' </summary>
    Public Structure FormStrings
        Public Const FormFacture As String = "133"
        Public Const FormFichePartenaire As String = "134"
        Public Const FormBCClient As String = "139"
        Public Const FormBLClient As String = "140"
        Public Const FormFactureFournisseur As String = "141"
        Public Const FormBCFournisseur As String = "142"
        Public Const FormBLFournisseur As String = "143"
        Public Const FormDevis As String = "149"
        Public Const FormArticle As String = "150"
        Public Const FormAvoirClient As String = "179"
        Public Const FormRetourClient As String = "180"
        Public Const FormAvoirFournisseur As String = "181"
        Public Const FormRetourFournisseur As String = "182"
        Public Const FormDevisAchat As String = "540000988"
        Public Const FormAppelClient As String = "60110"
        Public Const FormFacturePrePaiementClient As String = "60091"
        Public Const FormFacturePrePaiementFournisseur As String = "60092"
        Public Const FormContratDeService As String = "60126"
        Public Const FormFicheEquipementClient As String = "60150"
        Public Const FormTraduction As String = "60422"
        Public Const FormDetailLot As String = "65053"
        Public Const FormActivite As String = "651"
        Public Const FormFactureAcompteClient As String = "65300"
        Public Const FormFactureAcompteFournisseur As String = "65301"
        Public Const FormDemandeAcompteClient As String = "65308"
        Public Const FormDemandeAcompteFournisseur As String = "65309"
        Public Const FormSortieDeStock As String = "720"
        Public Const FormEntreeDeStock As String = "721"
        Public Const FormTransfertDeStock As String = "940"
        Public Const FormOrdreProduction As String = "65211"
        Public EnumNew As String
    End Structure

#Region "Structures"
    ''' <summary>
    ''' Holds one service-contract line: both serial numbers, the item, three dates and a Hashtable
    ''' of user fields.
    ''' </summary>
    Public Structure structBackupLinkServiceContract_Line
        Public InternalSerialNum As String
        Public ManufacturerSerialNum As String
        Public ItemCode As String
        Public StartDate As DateTime
        Public TerminationDate As DateTime
        Public EndDate As DateTime
        Public Userfields As Hashtable
    End Structure

    ''' <summary>
    ''' ContractLines is an untyped VB Collection; ContractType uses the DI API contract type enum.
    ''' </summary>
    Public Structure structBackupLinkServiceContract
        Public ContractID As Integer
        Public ContractType As SAPbobsCOM.BoContractTypes
        Public ContractLines As Collection
    End Structure

    Public Structure structBackupLinkCustomerEquipmentCard
        Public InsID As Integer
        Public colContractID As Collection
    End Structure
#End Region

    ''' <summary>
    ''' Storage modes for saved SQL: two registry scopes, the database, or Auto.
    ''' </summary>
    Public Enum enSQLSaveMode
		Local_Registre
		Global_Registre
		Database
		Auto
    End Enum

    ''' <summary>
    ''' Integer object type codes; the sales and purchase documents run consecutively from 13 to 23.
    ''' </summary>
    Public Structure ObjectIDs
        Public Const FactureClient As Integer = 13
        Public Const AvoirClient As Integer = 14
        Public Const BLClient As Integer = 15
        Public Const RetourClient As Integer = 16
        Public Const BCClient As Integer = 17
        Public Const FactureFournisseur As Integer = 18
        Public Const AvoirFournisseur As Integer = 19
        Public Const BLFournisseur As Integer = 20
        Public Const RetourFournisseur As Integer = 21
        Public Const BCFournisseur As Integer = 22
        Public Const Devis As Integer = 23
        Public Const EntreeStock As Integer = 59
        Public Const SortieStock As Integer = 60
        Public Const TransfertStock As Integer = 67
        Public EnumNew As String
    End Structure
    Public Structure MenuStrings
        ''' <summary>
        ''' MenuRoot has no As clause, so its type is inferred from the literal as String, like the
        ''' other menu constants.
        ''' </summary>
        Public Const MenuRoot = "43520"
        Public Const MenuEquipementClient As String = "3591"
        Public Const MenuContratDeService As String = "3585"
        Public Const MenuCherche As String = "1281"
        Public Const MenuNouveau As String = "1282"
        Public Const MenuSuivant As String = "1288"
        Public Const MenuPrecedent As String = "1289"
        Public Const MenuPremier As String = "1290"
        Public Const MenuDernier As String = "1291"
        Public Const MenuActualiser As String = "1304"
        Public Const MenuImpressionDocumentsVentes As String = "2058"
        Public Const MenuDefinition As String = "43525"
        Public Const MenuDevis As String = "2049"
        Public Const MenuVente As String = "2048"
        Public Const MenuAchats As String = "2304"
        Public Const MenuProduction As String = "4352"
        Public Const MenuFacture As String = "2053"
        Public Const MenuAddOn As String = "43523"
        Public Const MenuCancel As String = "1284"
        Public Const MenuClose As String = "1286"
        Public Const MenuSupprimerLigne As String = "1293"
        Public Const MenuAjouterLigne As String = "1292"
        Public Const MenuDuppliquerLigne As String = "1294"
        Public Const MenuDupliquer As String = "1287"
        Public Const MenuSupprimer As String = "1283"
        Public Const MenuRestaurerColonne As String = "1297"
        Public Const MenuAdapterColonne As String = "1300"
        Public EnumNew As String
    End Structure

    ''' <summary>
    ''' Server kinds; MSSQL_AND_HANA stands for both, beside the two single ones.
    ''' </summary>
    Public Enum SupportedServerType
        HANA
        MSSQL
        MSSQL_AND_HANA
    End Enum

    ''' <summary>
    ''' Kinds of SQL object (function, procedure, view, table and table type), which match by kind
    ''' the existence checks in ADO.
    ''' </summary>
    Public Enum Sql_Object_Type
        Fonction
        Procedure
        Vue
        Table
        TableType
    End Enum
End Class
