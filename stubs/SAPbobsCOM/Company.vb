' Stand-in for the SAP Business One DI API (SAPbobsCOM): Company, a connection to the company
' database, which here is the SQLite file <Server>/<CompanyDB>.db (Mono.Data.Sqlite).
Imports Mono.Data.Sqlite

Public Class Obj
    Inherits MarshalByRefObject
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

Partial Public Class Company
    Inherits Obj

    Private Const SysTables As String =
        "CREATE TABLE IF NOT EXISTS OUTB (TableName NVARCHAR(20), Descr NVARCHAR(30), TblNum INTEGER, ObjectType NVARCHAR(1), Archivable NVARCHAR(1));" &
        "CREATE TABLE IF NOT EXISTS CUFD (TableID NVARCHAR(20), FieldID INTEGER, AliasID NVARCHAR(18), Descr NVARCHAR(30), TypeID NVARCHAR(1), EditType NVARCHAR(1), SizeID INTEGER, EditSize INTEGER, Dflt NVARCHAR(254), [NotNull] NVARCHAR(1), RTable NVARCHAR(20));" &
        "CREATE TABLE IF NOT EXISTS UFD1 (TableID NVARCHAR(20), FieldID INTEGER, IndexID INTEGER, FldValue NVARCHAR(254), Descr NVARCHAR(254));" &
        "CREATE TABLE IF NOT EXISTS OUKD (TableName NVARCHAR(20), KeyId INTEGER, KeyName NVARCHAR(20), UniqueKey NVARCHAR(1));" &
        "CREATE TABLE IF NOT EXISTS UKD1 (TableName NVARCHAR(20), KeyId INTEGER, SubKeyId INTEGER, ColAlias NVARCHAR(18));" &
        "CREATE TABLE IF NOT EXISTS OUDO (Code NVARCHAR(20), Name NVARCHAR(100), TableName NVARCHAR(20));" &
        "CREATE TABLE IF NOT EXISTS UDO1 (Code NVARCHAR(20), TableName NVARCHAR(20));" &
        "CREATE TABLE IF NOT EXISTS OQCN (CategoryId INTEGER, CatName NVARCHAR(30));" &
        "CREATE TABLE IF NOT EXISTS OUQR (IntrnalKey INTEGER, QCategory INTEGER, QName NVARCHAR(100), QString NTEXT);" &
        "CREATE TABLE IF NOT EXISTS CSHS (IndexID INTEGER, FormID NVARCHAR(20), ItemID NVARCHAR(50), ColID NVARCHAR(50), ActionT NVARCHAR(1), QueryId INTEGER, Refresh NVARCHAR(1), FieldID NVARCHAR(50), ByField NVARCHAR(1));" &
        "CREATE TABLE IF NOT EXISTS OUPT (PermId NVARCHAR(20), Name NVARCHAR(100), ParentID NVARCHAR(20), Options NVARCHAR(1));" &
        "CREATE TABLE IF NOT EXISTS USR3 (UserCode NVARCHAR(25), PermId NVARCHAR(20), Permission INTEGER)"

    Friend Cn As SqliteConnection
    Friend Tx As SqliteTransaction
    Friend NewKey As String = ""
    Private ErrCode As Integer, ErrMsg As String = ""

    Public Property Server As String
    Public Property CompanyDB As String
    Public Property UserName As String
    Public Property Password As String
    Public Property DbServerType As BoDataServerTypes
    Public Property DbUserName As String
    Public Property DbPassword As String
    Public Property UseTrusted As Boolean
    Public Property LicenseServer As String
    Public Property language As Integer
    Public Property Version As Integer = 930000
    Public Property XmlExportType As BoXmlExportTypes
    Public Property XMLAsString As Boolean

    Public ReadOnly Property Connected As Boolean
        Get
            Return Cn IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property CompanyName As String
        Get
            Dim v = Scalar("SELECT CompnyName FROM OADM", True)
            ' When OADM is missing, has no row or holds a null name, this stub gives CompanyDB as
            ' the name, whereas the DI API takes the name from the company itself.
            Return If(v Is Nothing, CompanyDB, CStr(v))
        End Get
    End Property

    Public ReadOnly Property UserTables As New UserTables(Me)

    ''' <summary>
    ''' This stub ignores UserName, Password, DbServerType, DbUserName, DbPassword, UseTrusted and
    ''' LicenseServer: it checks only that the Server folder exists, then opens or creates the file
    ''' &lt;CompanyDB&gt;.db there and adds any missing system tables, whereas the DI API logs the
    ''' user in against the database server and the license server.
    ''' </summary>
    Public Function Connect() As Integer
        Try
            If Not IO.Directory.Exists(Server) Then Throw New Exception("Server folder not found: " & Server)
            Cn = New SqliteConnection("Data Source=" & IO.Path.Combine(Server, CompanyDB & ".db"))
            Cn.Open()
            Exec(SysTables)
            SetErr(0, "")
            Return 0
        Catch ex As Exception
            Cn = Nothing
            Return SetErr(-1, ex.Message)
        End Try
    End Function

    Public Sub Disconnect()
        If Cn IsNot Nothing Then Cn.Close()
        Cn = Nothing
        Tx = Nothing
    End Sub

    Public Function GetContextCookie() As String
        Return Guid.NewGuid.ToString
    End Function

    ''' <summary>The context is "cookie;Server;CompanyDB", as the UI stand-in gives it.</summary>
    Public Function SetSboLoginContext(ctx As String) As Integer
        Dim p = ctx.Split(";"c)
        If p.Length < 3 Then Return SetErr(-1, "Invalid login context")
        Server = p(1)
        CompanyDB = p(2)
        Return 0
    End Function

    Friend Function SetErr(code As Integer, msg As String) As Integer
        ErrCode = code
        ErrMsg = msg
        Return code
    End Function

    Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
        errCode = Me.ErrCode
        errMsg = Me.ErrMsg
    End Sub

    Public Function GetLastErrorCode() As Integer
        Return ErrCode
    End Function

    Public Function GetLastErrorDescription() As String
        Return ErrMsg
    End Function

    Public Function GetNewObjectKey() As String
        Return NewKey
    End Function

    Public ReadOnly Property InTransaction As Boolean
        Get
            Return Tx IsNot Nothing
        End Get
    End Property

    Public Sub StartTransaction()
        If Tx IsNot Nothing Then Throw New Exception("Transaction already started")
        Tx = Cn.BeginTransaction
    End Sub

    Public Sub EndTransaction(opt As BoWfTransOpt)
        If Tx Is Nothing Then Throw New Exception("No transaction is open")
        If opt = BoWfTransOpt.wf_Commit Then Tx.Commit() Else Tx.Rollback()
        Tx = Nothing
    End Sub

    Public Function GetCompanyService() As CompanyService
        Return New CompanyService With {.Comp = Me}
    End Function

    Public Function GetBusinessObject(type As BoObjectTypes) As Object
        Dim o As BO
        Select Case type
            Case BoObjectTypes.BoRecordset : Return New Recordset With {.Comp = Me}
            Case BoObjectTypes.BoBridge : Return New SBObob With {.Comp = Me}
            Case BoObjectTypes.oUserTables : o = New UserTablesMD
            Case BoObjectTypes.oUserFields : o = New UserFieldsMD
            Case BoObjectTypes.oUserKeys : o = New UserKeysMD
            Case BoObjectTypes.oUserObjectsMD : o = New UserObjectsMD
            Case BoObjectTypes.oBusinessPartners : o = New BusinessPartners
            Case BoObjectTypes.oServiceContracts : o = New ServiceContracts
            Case BoObjectTypes.oCustomerEquipmentCards : o = New CustomerEquipmentCards
            Case BoObjectTypes.oUserPermissionTree : o = New UserPermissionTree
            Case BoObjectTypes.oQueryCategories : o = New QueryCategories
            Case BoObjectTypes.oUserQueries : o = New UserQueries
            Case BoObjectTypes.oFormattedSearches : o = New FormattedSearches
            Case Else : o = New Documents(type)
        End Select
        o.Init(Me, type)
        Return o
    End Function

    ''' <summary>Reads the object type from BOM/BO/AdmInfo/Object, then the object from the XML.</summary>
    Public Function GetBusinessObjectFromXML(xml As String, index As Integer) As Object
        Dim x = If(XMLAsString, XElement.Parse(xml), XElement.Load(xml)).Element("BO")
        Dim o As BO = GetBusinessObject(CInt(x.Element("AdmInfo").Element("Object").Value))
        o.FromXml(x)
        Return o
    End Function

    Friend Function Cmd(sql As String, ParamArray args() As Object) As SqliteCommand
        If Cn Is Nothing Then Throw New Exception("The company is not connected")
        Dim c = New SqliteCommand(sql, Cn, Tx)
        For i = 0 To args.Length - 1
            c.Parameters.AddWithValue("@p" & i, args(i))
        Next
        Return c
    End Function

    Friend Function Exec(sql As String, ParamArray args() As Object) As Integer
        Using c = Cmd(sql, args)
            Return c.ExecuteNonQuery
        End Using
    End Function

    ''' <summary>First value of the first row, Nothing when none (or, with pSafe, on error).</summary>
    Friend Function Scalar(sql As String, pSafe As Boolean, ParamArray args() As Object) As Object
        Try
            Using c = Cmd(sql, args)
                Dim v = c.ExecuteScalar
                Return If(TypeOf v Is DBNull, Nothing, v)
            End Using
        Catch When pSafe
            Return Nothing
        End Try
    End Function

    Friend Function Rows(sql As String, ParamArray args() As Object) As List(Of Dictionary(Of String, Object))
        Dim l As New List(Of Dictionary(Of String, Object))
        Using c = Cmd(sql, args), r = c.ExecuteReader
            While r.Read
                l.Add(BO.Row(r))
            End While
        End Using
        Return l
    End Function

    Friend Function Columns(table As String) As List(Of String)
        Dim l As New List(Of String)
        Using c = Cmd("PRAGMA table_info(""" & table & """)"), r = c.ExecuteReader
            While r.Read
                l.Add(r("name").ToString)
            End While
        End Using
        Return l
    End Function
End Class
