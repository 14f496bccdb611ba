' Builds and opens connections to the company database behind the SBOcomp session, and stores and
' reads back the SQL password these connections use. SQLPassword picks where the password is kept
' from the shared SQLSaveMode: the global registry, the local registry or the @IXVINOR_SBOTSQL
' table. GetConnectionString combines that password with SQLLogin and with the server, database
' type and trust flag of SBOcomp. The three connection openers retry first under the
' Global_Registre mode, then under the Database mode, then restore SQLSaveMode and prompt the
' user. A second group manages a read connection for each application name, whose settings are
' stored in @IXVINOR_SBO_READPARAMS: initIXVINOR_SBO_READPARAMS creates the table,
' DefineReadingCon edits it, and GetReadingCnxString and GetReadingCnx use it.
#Region "Imports"

Imports ObsaTix
Imports ObsaTix.ADOTools
Imports SAPbobsCOM
Imports ObsaTix.Objets
Imports System.Runtime.InteropServices

#End Region

Partial Public Class SBOTools

    ''' <summary>
    ''' Key text for passwords kept in the database tables' row, as opposed to the product-name key
    ''' used for registry storage; the getter and setter both pass it through MD5 the same way, so
    ''' the stored value only decrypts when both sides agree.
    ''' </summary>
    Private Const _K As String = "<ENCRYPTION_KEY>"

    ''' <summary>
    ''' Sauvegarde ou récupération du mot de passe d'accès SQL SBO
    ''' </summary>
    Shared Property SQLPassword() As String
        Get
            ' Registry values are encrypted with a key built from the product name, so a registry
            ' password only decrypts under an application with the same ProductName.
            Dim K As Object = MD5(My.Application.Info.ProductName & "K¨.", False)
            Dim retour As String

            ' The Case Else branch covers Auto. It tries the local registry, then the global
            ' registry, and reads the table only when both come back empty.
            Select Case SQLSaveMode
                Case enSQLSaveMode.Global_Registre
                    retour = GlobalGetSetting(My.Application.Info.ProductName, "AuthSQL", "Password", "", Nothing)
                Case enSQLSaveMode.Local_Registre
                    retour = LocalGetSetting(My.Application.Info.ProductName, "AuthSQL", "Password", "")
                Case enSQLSaveMode.Database
                    retour = GetSelect("SELECT ""U_SQLPass"" FROM ""@IXVINOR_SBOTSQL""")
                    ' The setter encrypts the database copy with _K, so the key is switched only
                    ' on the branches that read the table.
                    K = MD5(_K, False)
                Case Else
                    retour = LocalGetSetting(My.Application.Info.ProductName, "AuthSQL", "Password", "")
                    If retour = "" Then retour = GlobalGetSetting(My.Application.Info.ProductName, "AuthSQL", "Password", "", Nothing)
                    ' The table is read only when a company session exists and is connected;
                    ' otherwise K stays the product-name key.
                    If retour = "" AndAlso SBOcomp IsNot Nothing AndAlso SBOcomp.Connected Then
                        ' A failure to create the table is shown to the user, but the SELECT is
                        ' still attempted.
                        If Not InitIXVINOR_SBOTSQL() Then MsgBox("Echec de la création de la table IXVINOR_SBOTSQL : " & SBOcomp.GetLastErrorDescription, MsgBoxStyle.Exclamation)
                        retour = GetSelect("SELECT ""U_SQLPass"" FROM ""@IXVINOR_SBOTSQL""")
                        K = MD5(_K, False)
                    End If
            End Select

            ' Any decryption error, such as a value written under a different key, yields an empty
            ' password instead of an exception.
            Try
                SQLPassword = StrDecrypt(retour, K, False)
            Catch ex As Exception
                SQLPassword = ""
            End Try
        End Get
        Set(value As String)
            Dim K As Object = MD5(My.Application.Info.ProductName & "K¨.", False)

            Select Case SQLSaveMode
                Case enSQLSaveMode.Global_Registre
                    GlobalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "Password", StrCrypt(value, K), Nothing)
                Case enSQLSaveMode.Local_Registre
                    LocalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "Password", StrCrypt(value, K))
                ' Here Auto writes only to the table when connected, while the getter's Auto reads
                ' the registry first. Without a connection the password goes to the global
                ' registry instead.
                Case enSQLSaveMode.Database, enSQLSaveMode.Auto
                    If SBOcomp IsNot Nothing AndAlso SBOcomp.Connected Then
                        If Not InitIXVINOR_SBOTSQL() Then MsgBox("Echec de la création de la table IXVINOR_SBOTSQL : " & SBOcomp.GetLastErrorDescription, MsgBoxStyle.Exclamation)
                        ' The table is kept to a single row with Code '1'. The first save inserts
                        ' it, and later saves run an UPDATE with no WHERE clause, overwriting
                        ' U_SQLPass.
                        If CDbl(GetSelect("SELECT COUNT(*) FROM ""@IXVINOR_SBOTSQL""")) < 1 Then
                            SQLExec("INSERT INTO ""@IXVINOR_SBOTSQL"" (""Code"", ""Name"", ""U_SQLPass"") VALUES ('1','1','" & StrClean(StrCrypt(value, MD5(_K, False)), False) & "')")
                        Else
                            SQLExec("UPDATE ""@IXVINOR_SBOTSQL"" SET ""U_SQLPass""='" & StrClean(StrCrypt(value, MD5(_K, False)), False) & "'")
                        End If
                    Else
                        GlobalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "Password", StrCrypt(value, K), Nothing)
                    End If
            End Select
        End Set
    End Property

#Region "Connection String"

    ''' <summary>
    ''' With SQL authentication, AskSqlCon is shown when no login is known or pForceAsk is set; a
    ''' cancelled dialog leaves SQLLogin and SQLPassword unchanged. pWithProviderInfo True builds a
    ''' string from DbServerType for the ADODB and OleDb callers, and False builds a SqlClient
    ''' string. Trusted connections pass an empty login and password.
    ''' </summary>
    Shared Function GetConnectionString(Optional ByVal pForceAsk As Boolean = False, Optional ByVal pWithProviderInfo As Boolean = True) As String

        If SBOcomp.UseTrusted = False Then
            If SQLLogin = "" OrElse pForceAsk Then
                Dim f As New AskSqlCon
                f.Login = SBOcomp.DbUserName
                If f.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    SQLLogin = f.Login
                    ' Assigning SQLPassword saves it under the current SQLSaveMode. The callers
                    ' restore the caller's mode before forcing this prompt, so a typed password is
                    ' saved where the caller's mode puts it.
                    SQLPassword = f.Pass
                End If
            End If
        End If
        If pWithProviderInfo Then
            If SBOcomp.UseTrusted = False Then
                Return GetConnectionStringFromParameters(SBOcomp.Server, SBOcomp.DbServerType, SQLLogin, SQLPassword, SBOcomp.UseTrusted, SBOcomp.CompanyDB)
            Else
                Return GetConnectionStringFromParameters(SBOcomp.Server, SBOcomp.DbServerType, "", "", True, SBOcomp.CompanyDB)
            End If
        Else
            If SBOcomp.UseTrusted = False Then
                Return ADONETTools.GetConnectionStringFromParameters(GetType(System.Data.SqlClient.SqlConnection), SBOcomp.Server, SQLLogin, SQLPassword, SBOcomp.UseTrusted, SBOcomp.CompanyDB)
            Else
                Return ADONETTools.GetConnectionStringFromParameters(GetType(System.Data.SqlClient.SqlConnection), SBOcomp.Server, "", "", SBOcomp.UseTrusted, SBOcomp.CompanyDB)
            End If
        End If
    End Function

#End Region

#Region "Connections"

    ''' <summary>
    ''' Retourne ou initialize un objet ADODB.Connection lié à SBO et le place dans ADOcnSBO
    ''' </summary>
    ''' <returns>Connection ADODB teste si besoin</returns>
    Shared Function GetADOcnx() As ADODB.Connection

        ' Opens with the current mode first; each failure moves to the next password source,
        ' because every GetConnectionString call rereads SQLPassword under the mode set at that
        ' moment.
        Dim CnxADOSBO As New ADODB.Connection
        CnxADOSBO.ConnectionString = GetConnectionString()
        Try
            CnxADOSBO.Open()
        Catch ex As Exception
            ' Remembers the caller's mode so the fallbacks can change SQLSaveMode and still put it
            ' back.
            Dim LastSaveMode = SQLSaveMode
            ' Example: with Auto, the order is the Auto lookup, then the global registry only,
            ' then the table only, then Auto again with a forced login prompt.
            SQLSaveMode = enSQLSaveMode.Global_Registre

            Try
                CnxADOSBO.ConnectionString = GetConnectionString()
                CnxADOSBO.Open()
            Catch ex2 As Exception
                SQLSaveMode = enSQLSaveMode.Database

                Try
                    CnxADOSBO.ConnectionString = GetConnectionString()
                    CnxADOSBO.Open()
                Catch ex3 As Exception
                    SQLSaveMode = LastSaveMode
                    ' This is the last attempt and it forces the dialog. If this Open fails, the
                    ' exception reaches the caller, with SQLSaveMode already restored.
                    CnxADOSBO.ConnectionString = GetConnectionString(True)
                    CnxADOSBO.Open()
                End Try
            End Try

            ' Restores the caller's mode after any fallback succeeded.
            SQLSaveMode = LastSaveMode
        End Try

        'Si connexion à une HANA(B1HVersion)
        If IsB1HVersion Then CnxADOSBO.Execute("SET SCHEMA " & SBOcomp.CompanyDB)

        ' Stores the opened connection as the shared ADO.ADOcnSBO, so each call replaces it with a
        ' new connection.
        ADO.ADOcnSBO = CnxADOSBO
        Return CnxADOSBO
    End Function

    ''' <summary>
    ''' Récupère une connexion ADO.NET standard à la base SBO
    ''' </summary>
    ''' <returns>Connexion ADO.Net standard SQL</returns>
    Shared Function GetSQLDataConnexion() As SqlClient.SqlConnection
        ' Uses the same fallback order as GetADOcnx but builds a SqlClient string, runs no schema
        ' statement and stores nothing in ADO.
        Dim Cnx As New SqlClient.SqlConnection
        Cnx.ConnectionString = GetConnectionString(False, False)
        Try
            Cnx.Open()
        Catch ex As Exception
            Dim LastSaveMode = SQLSaveMode
            SQLSaveMode = enSQLSaveMode.Global_Registre

            Try
                Cnx.ConnectionString = GetConnectionString(False, False)
                Cnx.Open()
            Catch ex2 As Exception
                SQLSaveMode = enSQLSaveMode.Database

                Try
                    Cnx.ConnectionString = GetConnectionString(False, False)
                    Cnx.Open()
                Catch ex3 As Exception
                    SQLSaveMode = LastSaveMode
                    Cnx.ConnectionString = GetConnectionString(True, False)
                    Cnx.Open()
                End Try
            End Try

            SQLSaveMode = LastSaveMode
        End Try
        Return Cnx
    End Function

    ''' <summary>
    ''' Récupère une connexion ADO.NET standard à la base SBO
    ''' </summary>
    ''' <returns>Connexion ADO.Net standard SQL</returns>
    Shared Function GetADONETcnx() As System.Data.OleDb.OleDbConnection
        ' Uses the same fallback order with the provider-style string; the OleDb connection is
        ' returned to the caller and not stored.
        Dim Cnx As New System.Data.OleDb.OleDbConnection

        Cnx.ConnectionString = GetConnectionString()
        Try
            Cnx.Open()
        Catch ex As Exception


            Dim LastSaveMode = SQLSaveMode
            SQLSaveMode = enSQLSaveMode.Global_Registre

            Try
                Cnx.ConnectionString = GetConnectionString()
                Cnx.Open()
            Catch ex2 As Exception
                SQLSaveMode = enSQLSaveMode.Database

                Try
                    Cnx.ConnectionString = GetConnectionString()
                    Cnx.Open()
                Catch ex3 As Exception
                    SQLSaveMode = LastSaveMode
                    Cnx.ConnectionString = GetConnectionString(True)
                    Cnx.Open()
                End Try
            End Try

            SQLSaveMode = LastSaveMode

        End Try

        Return Cnx

    End Function

#End Region

#Region "READING Parameters"

    ''' <summary>
    ''' Creates the table and five alphanumeric fields: Active with size 1, and Server, Port, Login
    ''' and Password with size 250. It returns False at the first Add that returns a nonzero code.
    ''' When the table already exists, its fields are not checked and True is returned.
    ''' </summary>
    Shared Function initIXVINOR_SBO_READPARAMS() As Boolean
        Dim ret As Integer
        Dim oUserTablesMD As SAPbobsCOM.UserTablesMD
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
        Dim Tablename As String = "IXVINOR_SBO_READPARAMS"

        If Not UDTExists(Tablename) Then
            oUserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTablesMD.TableName = Tablename
            oUserTablesMD.TableDescription = "Paramètres B1A"
            oUserTablesMD.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ret = oUserTablesMD.Add()
            ' Each metadata object is released right after Add, before the next GetBusinessObject
            ' call creates another one.
            ObsaTix.Objets.ReleaseComObject(oUserTablesMD)

            If ret <> 0 Then Return False

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = Tablename
            oUserFieldsMD.Name = "Active"
            oUserFieldsMD.Description = "Connexion de lecture active"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 1
            ret = oUserFieldsMD.Add()
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            If ret <> 0 Then Return False

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = Tablename
            oUserFieldsMD.Name = "Server"
            oUserFieldsMD.Description = "Server SQL"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 250
            ret = oUserFieldsMD.Add()
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            If ret <> 0 Then Return False

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = Tablename
            oUserFieldsMD.Name = "Port"
            oUserFieldsMD.Description = "Port"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 250
            ret = oUserFieldsMD.Add()
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            If ret <> 0 Then Return False

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = Tablename
            oUserFieldsMD.Name = "Login"
            oUserFieldsMD.Description = "Login"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 250
            ret = oUserFieldsMD.Add()
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            If ret <> 0 Then Return False

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = Tablename
            oUserFieldsMD.Name = "Password"
            oUserFieldsMD.Description = "Password"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 250
            ret = oUserFieldsMD.Add()
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            If ret <> 0 Then Return False
        End If
        oUserTablesMD = Nothing
        oUserFieldsMD = Nothing

        GC.Collect()
        Return True
    End Function


    ''' <summary>
    ''' Shows frmReadingParams filled from the row named pAppname, or from host and instance values
    ''' in SBO-COMMON when no row exists. On OK it replaces that row and returns True; on cancel
    ''' nothing is written and it returns False.
    ''' </summary>
    Shared Function DefineReadingCon(ByVal pAppname As String) As Boolean
        Dim reading_params As New frmReadingParams
        Dim rs As Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' This key must be built exactly as in GetReadingCnxString, or the saved password cannot
        ' be decrypted there.
        Dim K As Object = MD5(pAppname & "K¨.", False)

        rs.DoQuery("Select * from [@IXVINOR_SBO_READPARAMS] where Name='" & StrClean(pAppname, False) & "'")

        If Not rs.EoF Then
            ' Only 'Y' checks the box; any other stored value leaves it unchecked.
            reading_params.cReadingActive.Checked = (rs.Fields.Item("U_Active").Value = "Y")
            reading_params.tSQLServer2.Text = rs.Fields.Item("U_Server").Value
            reading_params.tPort.Text = rs.Fields.Item("U_Port").Value
            reading_params.tSQLLogin2.Text = rs.Fields.Item("U_Login").Value
            reading_params.tSQLPassword2.Text = StrDecrypt(rs.Fields.Item("U_Password").Value, K, False)
        Else
            'Récupération depuis le module
            rs.DoQuery("SELECT CAST(hana_host AS VARCHAR(200))Host,'3'+CAST(instance AS VARCHAR(2))+'15' Port FROM  " & vbCrLf &
                       "(SELECT ParamValue as 'hana_host' FROM [SBO-COMMON]..SLSP T0  " & vbCrLf &
                       "   INNER JOIN [SBO-COMMON]..SLSPP T1 ON T1.CompID=T0.CompID AND T0.CompType='IMCEsrv' WHERE ParamKey='host')v1  " & vbCrLf &
                       ", " & vbCrLf &
                       "(SELECT ParamValue as 'instance' FROM [SBO-COMMON]..SLSP T0 " & vbCrLf &
                       "   INNER JOIN [SBO-COMMON]..SLSPP T1 ON T1.CompID=T0.CompID AND T0.CompType='IMCEsrv' WHERE ParamKey='inst')v2")

            ' The query builds Port as '3' plus the instance plus '15'; for example, instance '00'
            ' gives '30015'. The login then defaults to SYSTEM.
            If Not rs.EoF Then
                reading_params.tSQLServer2.Text = rs.Fields.Item("Host").Value
                reading_params.tPort.Text = rs.Fields.Item("Port").Value
                reading_params.tSQLLogin2.Text = "SYSTEM"
            End If
        End If

        reading_params.TopMost = True

        If reading_params.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Deleting then inserting makes the save replace any earlier row for this name. Code
            ' and Name both hold pAppname, so there is one row per application.
            rs.DoQuery("Delete from [@IXVINOR_SBO_READPARAMS] where Name='" & StrClean(pAppname, False) & "'")
            ' The checkbox is stored as 'Y' or 'N', and GetReadingCnx treats only 'N' as inactive.
            rs.DoQuery("Insert into [@IXVINOR_SBO_READPARAMS] (Code, Name, U_Active, U_Server, U_Port ,  U_Login, U_Password) values ('" & StrClean(pAppname, False) & "'," & "'" & StrClean(pAppname, False) & "'," & "'" & IIf(reading_params.cReadingActive.Checked, "Y", "N") & "'," & "'" & StrClean(reading_params.tSQLServer2.Text, False) & "'," &
                                           "'" & StrClean(reading_params.tPort.Text, False) & "'," &
                                           "'" & StrClean(reading_params.tSQLLogin2.Text, False) & "'," & "'" & StrClean(StrCrypt(reading_params.tSQLPassword2.Text, K), False) & "')")
            Return True
        Else
            Return False
        End If


    End Function
    ''' <summary>
    ''' Builds an ODBC string for the HDBODBC32 driver from the row for pAppname, joining server and
    ''' port into SERVERNODE. For example, server 'srv' and port '30015' give
    ''' 'SERVERNODE=srv:30015'. It returns Nothing when no row exists and does not check U_Active.
    ''' </summary>
    Shared Function GetReadingCnxString(ByVal pAppname As String) As String
        Dim rs As Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim K As Object = MD5(pAppname & "K¨.", False)

        rs.DoQuery("Select * from [@IXVINOR_SBO_READPARAMS] where Name='" & StrClean(pAppname, False) & "'")
        If Not rs.EoF Then
            Return "DRIVER={HDBODBC32};" &
                         "UID=" & rs.Fields.Item("U_Login").Value & ";" &
                         "PWD=" & StrDecrypt(rs.Fields.Item("U_Password").Value, K, False) & ";" &
                         "SERVERNODE=" & rs.Fields.Item("U_Server").Value & ":" & rs.Fields.Item("U_Port").Value & ";" &
                         "DATABASE=" & SBOcomp.CompanyDB
        End If

        Return Nothing
    End Function

    'Retourne la Connection ADODB de lecture si elle est disponible sinon Nothing
    Shared Function GetReadingCnx(ByVal pAppname As String) As ADODB.Connection
        ' Returns Nothing when no row exists or U_Active is 'N'; any other U_Active value counts
        ' as active.
        Dim rs As Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim K As Object = MD5(pAppname & "K¨.", False)

        rs.DoQuery("Select * from [@IXVINOR_SBO_READPARAMS] where Name='" & StrClean(pAppname, False) & "'")

        If Not rs.EoF Then
            If rs.Fields.Item("U_Active").Value = "N" Then
                Return Nothing
            Else
                Dim CnxADOSBO As New ADODB.Connection
                Dim cnstring As String
                Try
                    ' The table is queried again here. If the row has gone, the string is Nothing,
                    ' Open fails and the Catch returns Nothing.
                    cnstring = GetReadingCnxString(pAppname)

                    ' Client-side cursors are set before Open, because CursorLocation applies to
                    ' recordsets opened from this connection.
                    CnxADOSBO.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    CnxADOSBO.ConnectionString = cnstring
                    CnxADOSBO.Open()
                    ' Sets the default schema to the company database, written as a quoted
                    ' identifier so its exact case is kept.
                    CnxADOSBO.Execute("SET SCHEMA " & """" & SBOcomp.CompanyDB & """")


                    Return CnxADOSBO
                Catch ex As Exception
                    ' Any failure to build or open the connection returns Nothing instead of
                    ' throwing, and a connection already opened is closed. This connection is not
                    ' stored as the shared ADO connection.
                    If CnxADOSBO.State <> 0 Then CnxADOSBO.Close()
                    Return Nothing
                End Try
            End If
        Else
            Return Nothing
        End If
    End Function

#End Region

End Class
