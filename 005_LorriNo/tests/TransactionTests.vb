' DI transactions that restore the cached links on rollback.
Public Class TransactionTests
    Inherits SBOTools
    Implements IDisposable

    ''' <summary>
    ''' xUnit calls this after each test. It stops the logging and rolls back any transaction that a
    ''' failed assertion left open, so the next test starts without one.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        LogInFile = False : LogInDB = False
        If InTransaction Then EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, False)
    End Sub

    ''' <summary>
    ''' Connects a fresh company and logs to a file in its folder at level 3. It caches contract 1
    ''' before the transaction starts and contract 2 inside it, so a rollback can be seen to drop
    ''' only the later entry.
    ''' </summary>
    Private Function Start() As String
        LogFile = IO.Path.Combine(TestCompany.Connect(), "log.txt")
        LogInFile = True : LogLevel = 3
        TestCompany.Exec("CREATE TABLE T (A INT)")
        colBackupLinkServiceContract = New Collection
        colBackupLinkServiceContract.Add(New structBackupLinkServiceContract With {.ContractID = 1}, "1")
        StartTransaction()
        TestCompany.Exec("INSERT INTO T VALUES (1)")
        colBackupLinkServiceContract.Add(New structBackupLinkServiceContract With {.ContractID = 2}, "2")
        Return LogFile
    End Function

    <Fact> Sub Transaction_RollsBackWithTheCacheAndLogsAtItsLevel_OrCommits()
        Dim f = Start()
        Assert.False(SBOapp.Company.enableAlerts)
        ' Rolling back at level 2 empties T, drops contract 2 from the cache, turns alerts back on
        ' and writes one log line at level 2.
        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 2)
        Assert.Equal("0", GetSelect("SELECT COUNT(*) FROM T"))
        Assert.Equal(1, colBackupLinkServiceContract.Count)
        Assert.True(SBOapp.Company.enableAlerts)
        Assert.Matches(" - 2 - -1 - .* - Rollback DI effectué$", IO.File.ReadAllLines(f).Single)
        StartTransaction()
        TestCompany.Exec("INSERT INTO T VALUES (1)")
        colBackupLinkServiceContract.Add(New structBackupLinkServiceContract With {.ContractID = 2}, "2")
        ' A commit keeps both the row and the two cached contracts.
        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
        Assert.Equal("1", GetSelect("SELECT COUNT(*) FROM T"))
        Assert.Equal(2, colBackupLinkServiceContract.Count)
    End Sub

    <Fact> Sub Transaction_RefusesNesting_AndEndingNone_QueuesLogs_AcceptsAnEndedDITransaction()
        Dim f = Start(), Old = Console.Out, Out As New IO.StringWriter
        ' A second StartTransaction throws, and the first transaction stays open.
        Assert.Throws(Of Exception)(Sub() StartTransaction())
        Assert.True(SBOcomp.InTransaction)
        LogInDB = True
        ' With database logging on inside a transaction, the entry stays queued in logs.
        AddLog("queued", 0)
        Assert.Equal(1, logs.Count)
        ' The DI transaction is ended directly on the company object. The EndTransaction below
        ' still succeeds: it prints Opération annulée, empties the queue, restores the cache and
        ' logs that the rollback was already done.
        SBOcomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
        Console.SetOut(Out)
        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 1, True)
        Console.SetOut(Old)
        Assert.Equal("Opération annulée", Out.ToString.Trim)
        Assert.Equal(0, logs.Count)
        Assert.Equal(1, colBackupLinkServiceContract.Count)
        Assert.Matches(" - 1 - -1 - .* - Rollback DI déja effectué$", IO.File.ReadAllLines(f)(2))
        SBOapp.Company.enableAlerts = False
        ' A commit with no transaction open throws, yet it still switches alerts back on.
        Assert.Throws(Of Exception)(Sub() EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit))
        Assert.True(SBOapp.Company.enableAlerts)
    End Sub
End Class
