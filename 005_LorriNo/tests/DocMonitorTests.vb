Imports SAPbouiCOM

' The open-document monitor on the client's quotation forms (type 149).
Public Class DocMonitorTests
    ' A quotation form of the client showing series 1, number 42, and the monitor started on it.
    Private Shared Function Start(pUid As String, pInSAP As clsDocMonitor.en_TypeAction, pInOther As clsDocMonitor.en_TypeAction, Optional pTimer As Integer = -1) As Form
        TestCompany.Connect("SBO" & pUid)
        SBOTools.SBOcomp.UserName = "manager" ' the client's user: Init installs the table for manager only
        clsDocMonitor.SBOcomp = Nothing
        clsDocMonitor.Init(SBOTools.SBOapp, pInSAP, pInOther, pTimer)
        SBOTools.SBOapp.LoadBatchActions(EvForm.Srf(pUid, "149", "1:4", "8:16", "88:113"))
        Dim F = SBOTools.SBOapp.Forms.Item(pUid)
        F.Items.Item("88").Specific.Value = "1"
        F.Items.Item("8").Specific.Value = "42"
        Return F
    End Function

    ' A row as the monitor of a program (pApp, process pPid) writes it for quotation 1/pDocNum.
    Private Shared Sub Row(pCode As String, pApp As String, pPid As Integer, Optional pDocNum As Integer = 42)
        TestCompany.Exec("INSERT INTO [@IXVINOR_DOCOUVERTS] (Code, Name, U_AppName, U_HostName, U_ProcessID, U_LoginWin, U_LoginSBO, U_Series, U_DocNum) VALUES ('" &
                         pCode & "','" & pCode & "','" & pApp & "','" & Environment.MachineName & "','" & pPid & "','" & Environment.UserName & "','manager','1','" & pDocNum & "')")
    End Sub

    Private Shared Function Codes() As String
        Return SBOTools.GetSelect("SELECT group_concat(Code, ',') FROM (SELECT Code FROM [@IXVINOR_DOCOUVERTS] ORDER BY Code)")
    End Function

    Private Shared ReadOnly MyPid As Integer = Process.GetCurrentProcess.Id

    <Fact> Sub Monitor_TellsOpenQuotationsBlocksAndClearsItsRows()
        Dim F = Start("L38A", clsDocMonitor.en_TypeAction.Informe, clsDocMonitor.en_TypeAction.Bloque)
        Assert.True(SBOTools.UDFExists("IXVINOR_DocOuverts", "LastSeen"))
        Row("1", "SDONE", 1)
        F.Mode = BoFormMode.fm_FIND_MODE
        Dim Said = EvForm.Out(Sub() F.Items.Item("1").Click())
        Assert.Contains("Ce document est déjà ouvert par '" & Environment.UserName & "' dans SDONE avec le login 'manager'", Said)
        Assert.False(F.Items.Item("1").Enabled)
        ' A second program asks about the quotation that SAP has open (row as WriteOpen writes it).
        Row("2", "SAP", MyPid)
        Assert.Contains("dans SAP ", clsDocMonitor.GetOpenState(1, "42", , , , "SDONE"))
        Assert.Equal("", clsDocMonitor.GetOpenState(1, "43"))
        ' With an age limit it asks DATEDIFF/GetDate, which the company file lacks.
        Assert.ThrowsAny(Of Exception)(Function() clsDocMonitor.GetOpenState(1, "42", 60))
        ' Closing the form removes what SAP wrote for the quotation.
        F.Close()
        Assert.Equal("1", Codes())
    End Sub

    <Fact> Sub Monitor_AllowsOrBlocksByItsTwoSettings_AndRecordsUpToItsTSqlBatch()
        Dim F = Start("L38B", clsDocMonitor.en_TypeAction.Bloque, clsDocMonitor.en_TypeAction.Informe)
        Row("1", "SDONE", 1)
        F.Mode = BoFormMode.fm_FIND_MODE
        Dim Said = EvForm.Out(Sub() F.Items.Item("1").Click())
        Assert.Contains("dans SDONE ", Said)
        Assert.True(F.Items.Item("1").Enabled)
        ' WriteOpen's T-SQL batch (begin tran, declare) stops on the company file.
        Assert.Contains("near ""tran"": syntax error", Said)
        ' Another SAP client opens the same quotation while this one loads it.
        AddHandler SBOTools.SBOapp.FormDataEvent, Sub(ByRef i As BusinessObjectInfo, ByRef b As Boolean)
                                                      If i.BeforeAction Then Row("3", "SAP", 1)
                                                  End Sub
        F.Mode = BoFormMode.fm_FIND_MODE
        Assert.Contains("dans SAP ", EvForm.Out(Sub() F.Items.Item("1").Click()))
        Assert.False(F.Items.Item("1").Enabled)
    End Sub

    <Fact> Sub Init_ClearsRowsOfDeadProcesses_AndItsTimerClearsItsOwn()
        Start("L38C", clsDocMonitor.en_TypeAction.Ignore, clsDocMonitor.en_TypeAction.Informe)
        Row("1", "SAP", 99999999) : Row("2", "SAP", MyPid, 7) : Row("3", "SDONE", 1)
        Try
            clsDocMonitor.Init(SBOTools.SBOapp, clsDocMonitor.en_TypeAction.Ignore, clsDocMonitor.en_TypeAction.Informe, 1)
            Assert.Equal("2,3", Codes())
            Dim T = Now.AddSeconds(10)
            While Codes() <> "3" AndAlso Now < T
                Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(50)
            End While
            ' The tick clears this process's rows; rewriting the open quotation's row stops at WriteOpen's T-SQL.
            Assert.Equal("3", Codes())
        Finally
            clsDocMonitor.SetTimerAutoActu(0)
        End Try
    End Sub

    <Fact> Sub CheckInstall_NamesTheFieldItCannotCreate()
        TestCompany.Connect("SBOL38D")
        ' A DocNum column left in the table without its field record.
        TestCompany.Exec("CREATE TABLE [@IXVINOR_DOCOUVERTS] (Code NVARCHAR(50), Name NVARCHAR(100), U_DocNum NVARCHAR(250))", "INSERT INTO OUTB (TableName, TblNum) VALUES ('IXVINOR_DOCOUVERTS', 1)")
        clsDocMonitor.SBOcomp = Nothing
        Assert.Contains("champ 'DocNum'", Assert.ThrowsAny(Of Exception)(Sub() clsDocMonitor.CheckInstall()).Message)
    End Sub

    <Fact> Sub ClosingTheQuotation_LeavesTheRowOfAnotherClientHoldingIt()
        Dim F = Start("L38E", clsDocMonitor.en_TypeAction.Informe, clsDocMonitor.en_TypeAction.Informe)
        Row("1", "SAP", 1) : Row("2", "SAP", MyPid)
        F.Mode = BoFormMode.fm_OK_MODE
        F.Close()
        Assert.Equal("1", Codes())
    End Sub
End Class
