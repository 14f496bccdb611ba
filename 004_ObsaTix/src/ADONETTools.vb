Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class ADONETTools

    ''' <summary>
    ''' Exécute une commande SQL sur la base spécifiée, via ADO.NET.
    ''' </summary>
    ''' <param name="pCnx">la connexion ADO.NET a la base</param>
    ''' <param name="pReqSql">la requete SQL</param>
    ''' <param name="pCommandTimeout">le timeout optionnel, en secondes</param>
    Public Shared Sub SqlExecute(ByVal pCnx As SqlConnection, ByVal pReqSql As String, Optional ByVal pCommandTimeout As Integer = -1)
        Dim Cmd As SqlCommand

        Cmd = New SqlCommand(pReqSql, pCnx)
        ' -1 keeps the provider's default timeout. 0 is passed through and means no limit.
        If Not (pCommandTimeout = -1) Then
            Cmd.CommandTimeout = pCommandTimeout
        End If
        Cmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Exécute une commande SQL sur la base spécifiée, via ADO.NET.
    ''' </summary>
    ''' <param name="pCnx">la connexion ADO.NET a la base</param>
    ''' <param name="pReqSql">la requete SQL</param>
    ''' <param name="pCommandTimeout">le timeout optionnel, en secondes</param>
    Public Shared Sub SqlExecute(ByVal pCnx As OleDbConnection, ByVal pReqSql As String, Optional ByVal pCommandTimeout As Integer = -1)
        Dim Cmd As OleDbCommand

        Cmd = New OleDbCommand(pReqSql, pCnx)
        If Not (pCommandTimeout = -1) Then
            Cmd.CommandTimeout = pCommandTimeout
        End If
        Cmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Exécute une commande SQL sur la base spécifiée, via ADO.NET.
    ''' </summary>
    ''' <param name="pCnx">la connexion ADO.NET a la base</param>
    ''' <param name="pReqSql">la requete SQL</param>
    ''' <param name="pCommandTimeout">le timeout optionnel, en secondes</param>
    Public Shared Sub SqlExecute(ByVal pCnx As Odbc.OdbcConnection, ByVal pReqSql As String, Optional ByVal pCommandTimeout As Integer = -1)
        Dim Cmd As Odbc.OdbcCommand

        Cmd = New Odbc.OdbcCommand(pReqSql, pCnx)
        If Not (pCommandTimeout = -1) Then
            Cmd.CommandTimeout = pCommandTimeout
        End If
        Cmd.ExecuteNonQuery()

    End Sub


    ''' <summary>
    ''' Splits the file into batches at lines exactly equal to "GO", which is case-sensitive and
    ''' allows no surrounding spaces. Example: lines A, B, GO, C give the batches CRLF A CRLF B and
    ''' CRLF C. No transaction wraps the batches, so batches already executed stay applied if a
    ''' later one fails.
    ''' </summary>
    Public Shared Sub SqlExecuteScript(ByVal pCnx As SqlConnection, ByVal pFichierScript As String, Optional ByVal pIgnoreErreurs As Boolean = False)
        Dim SR As IO.StreamReader = Nothing
        Dim Req As Text.StringBuilder = Nothing

        'Si on veut ignorer les erreurs e'ventuelles : 
        If pIgnoreErreurs Then
            ' A failing batch is then skipped and the following batches still run.
            On Error Resume Next
        Else
            On Error GoTo Erreur
        End If

        ' A read that fails leaves Ligne at Nothing, which ends the script.
        Dim Ligne As String = Nothing
        ' StreamReader reads UTF-8 by default and switches encoding if it detects a byte order
        ' mark.
        SR = New IO.StreamReader(pFichierScript)

        'Lit la premie're ligne du fichier : 
        Ligne = SR.ReadLine

        While Not Ligne Is Nothing
            Req = New Text.StringBuilder

            'on construit une requete a  partir de toutes les lignes :
            While Not Ligne Is Nothing AndAlso Ligne <> "GO"
                Req.Append(Chr(13) & Chr(10) & Ligne)
                Ligne = Nothing
                Ligne = SR.ReadLine
            End While

            'on execute la requete :
            SqlExecute(pCnx, Req.ToString)

            'on passe a  la requete suivante : 
            If Not Ligne Is Nothing Then
                Ligne = Nothing
                Ligne = SR.ReadLine
            End If
        End While

        'Fermeture du fichier :
        If Not SR Is Nothing Then SR.Close()
        Exit Sub

Erreur:
        'Fermeture du fichier avant de rendre l'erreur :
        If Not SR Is Nothing Then SR.Close()
        Throw Err.GetException()
    End Sub

    ''' <summary>
    ''' Permet de récupérer le premier champ retourné par une requete, ou la valeur spécifié par pField, 
    ''' si ce champ existe dans le jeu de données retourné.
    ''' </summary>
    ''' <param name="pCnx">La connexion ADO.NET</param>
    ''' <param name="pReqSql">La requete SQL à exécuter</param>
    ''' <param name="pField">le champ</param>
    Public Shared Function GetOne(ByVal pCnx As SqlConnection, ByVal pReqSql As String, Optional ByVal pField As String = "") As String
        Dim Da As SqlDataAdapter
        Dim T As New DataTable()

        ' The whole result set is loaded, although only the first row is used.
        Da = New SqlDataAdapter(pReqSql, pCnx)
        Da.Fill(T)
        ' Returns "" when there is no row or the value is DBNull. Otherwise the value is converted
        ' to String on return.
        If T.Rows.Count < 1 Then Return ""

        If pField = "" Then
            If IsDBNull(T.Rows(0)(0)) Then Return ""
            Return T.Rows(0)(0)
        Else
            ' pField must name a column of the result, or DataRow throws.
            If IsDBNull(T.Rows(0)(pField)) Then Return ""
            Return T.Rows(0)(pField)
        End If
    End Function

    ''' <summary>
    ''' Identical to GetOne.
    ''' </summary>
    Public Shared Function GetSelect(ByVal pCnx As SqlConnection, ByVal pReqSql As String, Optional ByVal pField As String = "") As String
        Return GetOne(pCnx, pReqSql, pField)
    End Function

    ''' <summary>
    ''' Fait appel  un objet SQLAdapter pour récupérer les données d'une requete sous forme de Datatable.
    ''' </summary>
    ''' <param name="pCnx">La connexion ADO.NET</param>
    ''' <param name="pReqSql">La Requte SQL</param>
    ''' <param name="pTableName">Le nom associé au résultat de la requete</param>
    Public Shared Function QueryToDataTable(ByVal pCnx As SqlConnection, ByVal pReqSql As String, _
                                            Optional ByVal pTableName As String = "") As DataTable
        Dim Tb As DataTable
        Dim Da As SqlDataAdapter

        ' An empty name leaves the DataTable with its default name.
        If pTableName <> "" Then
            Tb = New DataTable(pTableName)
        Else
            Tb = New DataTable()
        End If

        Da = New SqlDataAdapter(pReqSql, pCnx)
        Da.Fill(Tb)

        Return Tb
    End Function

    ''' <summary>
    ''' Vérifie si une enregistrement existe.
    ''' </summary>
    ''' <param name="pCnx">La connexion ADO.NET</param>
    ''' <param name="pReqSql">La requete SQL de recherche</param>
    Public Shared Function Exists(ByVal pCnx As SqlConnection, ByVal pReqSql As String) As Boolean
        Dim Da As SqlDataAdapter
        Dim T As New DataTable()

        Da = New SqlDataAdapter(pReqSql, pCnx)
        Da.Fill(T)

        ' Any returned row counts, whatever its content.
        Return (T.Rows.Count > 0)
    End Function

    ''' <summary>
    ''' Only SqlConnection is handled; any other type throws. Example with SQL authentication,
    ''' server S, login u, password p and base D: "Data Source=S;User ID=u;Password=p;Initial
    ''' Catalog=D". With Windows authentication, login and password are ignored.
    ''' </summary>
    Public Shared Function GetConnectionStringFromParameters(ByVal pCnxType As Type, ByVal pServer As String, ByVal pLogin As String, ByVal pPassword As String, _
                                                             ByVal pAuthWin As Boolean, Optional ByVal pDB As String = Nothing) As String
        Dim Res As String = ""
        Dim Res2 As String = ""

        Select Case pCnxType.FullName
            Case GetType(SqlConnection).FullName
                'On d'finit le premier partie de la chaine de connexion :
                If pAuthWin Then
                    'Si on utilise de l'authentification Windows
                    Res = "Integrated Security=SSPI;Data Source=" & pServer
                    'On complete avec la base :
                    Res2 = "Initial Catalog=" & pDB
                Else
                    'On utilise de l'authentification SQL Server
                    Res = New SqlConnectionStringBuilder With {.DataSource = pServer, _
                        .UserID = pLogin, .Password = pPassword}.ConnectionString
                    'On complete avec la base : 
                    Res2 = "Initial Catalog=" & pDB
                End If


            Case Else
                Throw New Exception("ADONETTools.GetConnectionStringFromParameters : Le type de connexion '" & pCnxType.ToString & "'n'est pas géré !")

        End Select

        'S'il y a une base on rajoute :
        If Not pDB Is Nothing Then
            Res = Res & ";" & Res2
        End If

        Return Res
    End Function

    ''' <summary>
    ''' Crée une connexion ADO.NET a  une base de données
    ''' </summary>
    ''' <param name="pCnxType">Le type de connexion</param>
    ''' <param name="pServer">Le serveur</param>
    ''' <param name="pLogin">Le login</param>
    ''' <param name="pPassword">le mot de passe</param>
    ''' <param name="pAuthWin">le mode d'authentification (Windows ou SQL Server)</param>
    ''' <param name="pDB">la base de donne'es</param>
    ''' <returns>Une connexion ADO.NET ouverte (IDbConnection)</returns>
    Public Shared Function CreateADONETCnx(ByVal pCnxType As Type, ByVal pServer As String, ByVal pLogin As String, _
                                             ByVal pPassword As String, ByVal pAuthWin As Boolean, _
                                             Optional ByVal pDB As String = Nothing) As IDbConnection
        Dim CnxString As String

        CnxString = GetConnectionStringFromParameters(pCnxType, pServer, pLogin, pPassword, pAuthWin, pDB)
        Return CreateADONETCnx(pCnxType, CnxString)

    End Function
    ''' <summary>
    ''' Unlike the first overload, this accepts any type that has a constructor taking a connection
    ''' string. The connection is returned open, and the caller must close it.
    ''' </summary>
    Public Shared Function CreateADONETCnx(ByVal pCnxType As Type, ByVal pCnxString As String) As IDbConnection
        Dim Res As IDbConnection = Activator.CreateInstance(pCnxType, pCnxString)
        Res.Open()

        Return Res
    End Function

End Class
