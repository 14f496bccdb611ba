' The stored values of the service contract statuses.
Public Class ServiceContractStatusTests
    <Fact> Sub GetEnumValueForStatut_ProbesTheStatusesOnceInstalled()
        TestCompany.Connect()
        TestCompany.Exec("CREATE TABLE OCRD (CardCode TEXT, CardType TEXT, FrozenFor TEXT)", "INSERT INTO OCRD VALUES ('C1', 'C', 'N')",
                         "CREATE TABLE OCTR (ContractID INTEGER, CustomerCode TEXT, Status TEXT, StartDate DATE, EndDate DATE, TerminationDate DATE)")
        ' With both flags False, the first install returns True and stores status code 1. The same
        ' call at the end returns False.
        Assert.True(SBOTools.DI.ServiceContracts.CheckInstall(False, False))
        Assert.Equal("1", SBOTools.GetSelect("SELECT Code FROM ""@OPT1_CTR_STATUS"""))
        SBOTools.SBOcomp.StartTransaction()
        ' Probing inside an open transaction throws a message containing Transaction interrompue,
        ' and no transaction stays open afterwards.
        Assert.Contains("Transaction interrompue", Assert.ThrowsAny(Of Exception)(Sub() SBOTools.DI.ServiceContracts.GetEnumValueForStatut(SAPbobsCOM.BoSvcContractStatus.scs_Draft)).Message)
        Assert.False(SBOTools.SBOcomp.InTransaction)
        ' Outside a transaction each status maps to a stored number: draft 2, approved 0, frozen 1
        ' and terminated 3. The probing leaves no contract rows behind.
        Assert.Equal(2, SBOTools.DI.ServiceContracts.GetEnumValueForStatut(SAPbobsCOM.BoSvcContractStatus.scs_Draft))
        Assert.Equal(0, SBOTools.DI.ServiceContracts.GetEnumValueForStatut(SAPbobsCOM.BoSvcContractStatus.scs_Approved))
        Assert.Equal(1, SBOTools.DI.ServiceContracts.GetEnumValueForStatut(SAPbobsCOM.BoSvcContractStatus.scs_Frozen))
        Assert.Equal(3, SBOTools.DI.ServiceContracts.GetEnumValueForStatut(SAPbobsCOM.BoSvcContractStatus.scs_Terminated))
        Assert.Equal("0", SBOTools.GetSelect("SELECT COUNT(*) FROM OCTR"))
        Assert.False(SBOTools.DI.ServiceContracts.CheckInstall(False, False))
    End Sub
End Class
