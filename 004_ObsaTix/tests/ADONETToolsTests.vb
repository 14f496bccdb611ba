Imports System.Data.Odbc
Imports System.Data.SqlClient

' The Odbc path runs for real on SQLite (unixODBC, driver SQLite3); SqlClient and OleDb
' need a server or a provider that this machine lacks, so their tests stop at that boundary.
Public Class ADONETToolsTests

    ''' <summary>
    ''' Each call makes a new SQLite file with a random name in the temp folder, so no two tests
    ''' share a database; the test below expects the connection to come back already open.
    ''' </summary>
    Private Shared Function SqliteCnx() As IDbConnection
        Dim f As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName & ".db")
        Return ADONETTools.CreateADONETCnx(GetType(OdbcConnection), "Driver=SQLite3;Database=" & f)
    End Function

    <Fact> Sub SqlExecute_Odbc_RunsTheStatementsOnAnOpenConnection()
        Using Cnx As OdbcConnection = SqliteCnx()
            Assert.Equal(ConnectionState.Open, Cnx.State)
            ADONETTools.SqlExecute(Cnx, "CREATE TABLE T (Code varchar(8))")
            ADONETTools.SqlExecute(Cnx, "INSERT INTO T VALUES ('A1')", 5)
            Assert.Equal("A1", New OdbcCommand("SELECT Code FROM T", Cnx).ExecuteScalar())
            ' A failing statement is not swallowed: the driver's OdbcException reaches the caller.
            Assert.Throws(Of OdbcException)(Sub() ADONETTools.SqlExecute(Cnx, "INSERT INTO Missing VALUES (1)"))
        End Using
    End Sub

    <Fact> Sub SqlExecuteScript_StopsOnTheFirstFailingBatchUnlessErrorsAreIgnored()
        Dim f As String = IO.Path.GetTempFileName
        ' The GO line splits the script into two batches, "SELECT 1" and "SELECT 2".
        IO.File.WriteAllLines(f, {"SELECT 1", "GO", "SELECT 2"})
        ' Port 1 on the local machine with a one-second timeout makes the connection fail fast, so
        ' every batch fails.
        Using Cnx As New SqlConnection("Data Source=127.0.0.1,1;Connect Timeout=1")
            ' Without the ignore flag, the first failing batch stops the script with
            ' InvalidOperationException.
            Assert.Throws(Of InvalidOperationException)(Sub() ADONETTools.SqlExecuteScript(Cnx, f))
            ' With the ignore flag set, the same failures let the call return without throwing.
            ADONETTools.SqlExecuteScript(Cnx, f, True)
        End Using
    End Sub

    <Fact> Sub Reads_GoThroughSqlClient()
        Using Cnx As New SqlConnection("Data Source=127.0.0.1,1;Connect Timeout=1")
            ' Each read goes through SqlClient, so an unreachable server surfaces as SqlException
            ' rather than an empty result.
            Assert.Throws(Of SqlException)(Function() ADONETTools.GetSelect(Cnx, "SELECT 1"))
            Assert.Throws(Of SqlException)(Function() ADONETTools.Exists(Cnx, "SELECT 1"))
            Assert.Throws(Of SqlException)(Function() ADONETTools.QueryToDataTable(Cnx, "SELECT 1", "T"))
        End Using
    End Sub

    <Fact> Sub GetConnectionStringFromParameters_SqlAndWindowsAuthentication()
        ' With SQL authentication the user, password and catalog follow the data source, in that
        ' order.
        Assert.Equal("Data Source=S;User ID=u;Password=p;Initial Catalog=D", ADONETTools.GetConnectionStringFromParameters(GetType(SqlConnection), "S", "u", "p", False, "D"))
        ' With Windows authentication, Integrated Security comes first and the login and password
        ' are left out.
        Assert.Equal("Integrated Security=SSPI;Data Source=S", ADONETTools.GetConnectionStringFromParameters(GetType(SqlConnection), "S", "u", "p", True))
        ' An ODBC connection type is refused by this builder.
        Assert.ThrowsAny(Of Exception)(Function() ADONETTools.GetConnectionStringFromParameters(GetType(OdbcConnection), "S", "u", "p", True))
    End Sub

    ' Mono's OleDb throws NotImplementedException from its finalizers, which ends the process:
    ' ADONET_OLERecordset cannot run here at all.
    <Fact> Sub SQLRecordset_LetsTheErrorReachTheCaller()
        Dim Sql As New ADONET_SQLRecordset With {.K = "key"}
        ' The connection has no connection string, so Open fails, and the
        ' InvalidOperationException must reach the caller.
        Assert.Throws(Of InvalidOperationException)(Function() Sql.Open("SELECT 1", New SqlConnection))
    End Sub

    <Fact> Sub SqlExecuteScript_IgnoringErrorsEndsOnAMissingScript()
        ' A missing script with errors ignored must still end: Task.Run with a 10-second wait
        ' turns a hang into a failed assertion instead of a blocked test run.
        Dim Run = Task.Run(Sub() ADONETTools.SqlExecuteScript(New SqlConnection, IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName), True))
        Assert.True(Run.Wait(10000))
    End Sub

    <Fact> Sub GetConnectionStringFromParameters_KeepsASemicolonInLoginAndPassword()
        ' Parsing the result back with SqlConnectionStringBuilder shows that the semicolons stayed
        ' inside the values instead of splitting them into extra keys.
        Dim Cs As New SqlConnectionStringBuilder(ADONETTools.GetConnectionStringFromParameters(GetType(SqlConnection), "S", "dupont;jean", "mot;passe", False, "D"))
        Assert.Equal({"dupont;jean", "mot;passe", "D"}, {Cs.UserID, Cs.Password, Cs.InitialCatalog})
        ' The ADO connection string (OLE DB, or ODBC on HANA) keeps them too.
        Dim Ole As New Common.DbConnectionStringBuilder With {.ConnectionString = ADOTools.GetConnectionStringFromParameters("S", "dst_MSSQL2016", "dupont;jean", "mot;passe", False, "D")}
        Assert.Equal({"dupont;jean", "mot;passe", "D"}, {Ole("User ID"), Ole("Password"), Ole("Initial Catalog")})
        ' On HANA, DbConnectionStringBuilder(True) follows ODBC rules and wraps each value that
        ' holds a semicolon in braces.
        Assert.Equal("Driver={HDBODBC};ServerNode=S;UID={dupont;jean};PWD={mot;passe}", ADOTools.GetConnectionStringFromParameters("S", "dst_HANADB", "dupont;jean", "mot;passe", False))
    End Sub

End Class
