' Tests share SBOTools' shared state: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A new company file in a temp folder, connected as an add-on connects: through the UI stand-in
''' named by B1STUB_SERVER and B1STUB_COMPANYDB.
''' </summary>
Public Module TestCompany
    Public Function Connect(Optional ByVal pCompanyDB As String = "SBODEMO") As String
        Dim Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)).FullName
        Environment.SetEnvironmentVariable("B1STUB_SERVER", Dir)
        Environment.SetEnvironmentVariable("B1STUB_COMPANYDB", pCompanyDB)
        Assert.True(SBOTools.Connect(), SBOTools.LastErrorString)
        Return Dir
    End Function

    ''' <summary>Runs pAction in a new empty current folder: no folder "c:" there stands for the C: drive.</summary>
    Public Sub InFolderWithoutC(ByVal pAction As Action)
        Dim Cwd As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)).FullName
        Try
            pAction()
        Finally
            Environment.CurrentDirectory = Cwd
        End Try
    End Sub

    ''' <summary>Runs statements on the company file (business tables and rows that a test needs).</summary>
    Public Sub Exec(ParamArray pSql() As String)
        Dim Rs As SAPbobsCOM.Recordset = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        For Each s As String In pSql
            Rs.DoQuery(s)
        Next
    End Sub
End Module
