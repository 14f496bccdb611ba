' The flow settings of a company.
Public Class FlowSettingsTests
    <Fact> Sub FlowSettings_SavedAndLoaded_OneFlowRunByHand()
        NewCompany("FLOWS")
        Quote(1, "C1", "OP")
        ' Flow B reads a table that does not exist, yet it never runs, because only flow A is run
        ' by name below.
        Dim soc = Societe("FLOWS", Flow("A", Q), Flow("B", "SELECT * FROM absent", pForce:=True))
        Dim l = clsSDOneParamsSociete.Load("FLOWS")
        Assert.Equal(soc.ToXML, l.ToXML)
        ' A company with no saved settings loads as Nothing.
        Assert.Null(clsSDOneParamsSociete.Load("NONE"))
        Assert.True(l.Execute(True, "A"))
        Assert.Equal("Inf24001", Sel("SELECT U_IXVINOR_Dossier FROM OQUT"))
    End Sub

    <Fact> Sub ManualRun_StopsAtTheFirstRefusedRow_NextRunStartsWithoutErrors()
        NewCompany("BYHAND")
        Quote(1, "", "OP")
        Quote(2, "C1", "OP")
        Dim f = Flow("A", Q)
        ' A flow with no schedule still runs when run by hand.
        f.Plannif = Nothing
        Dim soc = Societe("BYHAND", f)
        Assert.False(soc.Execute(True, "A"))
        ' The first refused row stops the run. Quotation 2, which is valid, gets no job file
        ' either.
        Assert.Equal((-1, "Code client non renseigné", ""), (f.LastErrorCode, f.LastErrorString, Sel("SELECT group_concat(Code) FROM ""@IXVINOR_DOSSIER""")))
        Exec("UPDATE OQUT SET CardCode = 'C1'")
        Assert.True(soc.Execute(True, "A"))
        ' The second run starts with no error left over from the first.
        Assert.Equal((0, "", ""), (f.LastErrorCode, f.LastErrorString, soc.LastErrorString))
        Assert.Equal("Inf24001,Inf24002", Sel("SELECT group_concat(Code) FROM ""@IXVINOR_DOSSIER"""))
    End Sub
End Class
