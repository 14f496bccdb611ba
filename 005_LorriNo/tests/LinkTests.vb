' Unlinking and relinking service contracts and equipment cards; the contract counter.
Public Class LinkTests
    ''' <summary>
    ''' Builds service contract 3 for partner C1, type S, with one PUMP line on equipment card 5.
    ''' The backup collections are reset first, so nothing left by another test can be restored
    ''' here.
    ''' </summary>
    Private Shared Sub Contract()
        ' The add-on creates the backup collections (UnLinkServiceContract's contract).
        SBOTools.colBackupLinkServiceContract = New Collection : SBOTools.colBackupLinkCustomerEquipmentCard = New Collection
        TestCompany.Exec("CREATE TABLE OCTR (ContractID INT, CustomerCode TEXT, ContractType TEXT, EndDate TEXT, TerminationDate TEXT)",
                         "CREATE TABLE CTR1 (ContractID INT, Line INT, ItemCode TEXT, ItemName TEXT, ItemGroup INT, InternalSN TEXT, ManufSN TEXT, InsID INT, StartDate TEXT, EndDate TEXT, TerminationDate TEXT)",
                         "INSERT INTO OCTR VALUES (3, 'C1', 'S', '2030-12-31', '2030-12-31')",
                         "INSERT INTO CTR1 VALUES (3, 1, 'PUMP', 'Pump', 0, 'SN1', 'M1', 5, '2024-01-01', '2025-12-31', '2025-12-31')")
    End Sub

    <Fact> Sub UnLinkThenReLinkCustomerEquipmentCard_RestoresItsContracts()
        TestCompany.Connect("L12")
        Contract()
        ' Seeds the ONNM counter at AutoKey 1 and adds a second line, VALVE on card 6, so the
        ' relink can be checked for putting back exactly the lines that existed.
        TestCompany.Exec("CREATE TABLE ONNM (ObjectCode TEXT, AutoKey INT)", "INSERT INTO ONNM VALUES ('190', 1)",
                         "INSERT INTO CTR1 VALUES (3, 2, 'VALVE', 'Valve', 0, 'SN2', 'M2', 6, '2024-01-01', '2025-12-31', '2025-12-31')")
        ' This item group is written onto unlinked lines, and the next check reads it back as 104.
        SBOTools.oItemGroupsDeLink = 104
        Assert.True(SBOTools.UnLinkCustomerEquipmentCard(5), SBOTools.LastErrorString)
        Assert.Equal("I|104||", SBOTools.GetSelect("SELECT ContractType||'|'||ItemGroup||'|'||IFNULL(InternalSN,'')||'|'||IFNULL(ItemCode,'') FROM OCTR JOIN CTR1 USING (ContractID)"))
        Assert.True(SBOTools.ReLinkCustomerEquipmentCard(5), SBOTools.LastErrorString)
        Assert.Equal("S|0|SN1|M1|PUMP|2025-12-31", SBOTools.GetSelect("SELECT ContractType||'|'||ItemGroup||'|'||InternalSN||'|'||ManufSN||'|'||ItemCode||'|'||substr(CTR1.EndDate,1,10) FROM OCTR JOIN CTR1 USING (ContractID)"))
        ' The two lines come back, no more.
        Assert.Equal("1:SN1,2:SN2", SBOTools.GetSelect("SELECT group_concat(Line||':'||InternalSN) FROM (SELECT * FROM CTR1 ORDER BY Line)"))
        ' The counter moves from 1 to 4, one past the highest ContractID, 3.
        Assert.True(SBOTools.CorrectServiceContractNextKey())
        Assert.Equal("4", SBOTools.GetSelect("SELECT AutoKey FROM ONNM"))
    End Sub

    <Fact> Sub LinkErrors_NameTheirSourceAndMissingContracts()
        TestCompany.Connect("L12B")
        SBOTools.colBackupLinkServiceContract = New Collection
        ' No CTR1 table: the failure is reported as UnLinkCustomerEquipmentCard's (slip: named UnLinkServiceContract).
        Assert.False(SBOTools.UnLinkCustomerEquipmentCard(5))
        Assert.Equal("UnLinkCustomerEquipmentCard", SBOTools.LastErrorSource)
        ' With no ONNM table the correction fails, and its message starts with the French text
        ' checked next.
        Assert.False(SBOTools.CorrectServiceContractNextKey())
        Assert.StartsWith("Echec à la correction", SBOTools.LastErrorString)
        Contract()
        ' Contract 8 does not exist, so unlinking fails with its number in the message.
        Assert.False(SBOTools.UnLinkServiceContract("8"))
        Assert.Equal("Contrat N°8 introuvable ou inaccessible", SBOTools.LastErrorString)
        ' Relinking a contract that was never unlinked still succeeds and leaves its type S.
        Assert.True(SBOTools.ReLinkServiceContract("3"))
        Assert.Equal("S", SBOTools.GetSelect("SELECT ContractType FROM OCTR"))
    End Sub

    <Fact> Sub UnLinkServiceContract_ARefusedUpdateCanBeTriedAgain()
        TestCompany.Connect("L12C")
        Contract()
        ' The trigger aborts every update of OCTR, so the contract type cannot be changed.
        TestCompany.Exec("CREATE TRIGGER R BEFORE UPDATE ON OCTR BEGIN SELECT RAISE(ABORT, 'refusé'); END")
        Assert.False(SBOTools.UnLinkServiceContract("3"))
        ' The second call fails the same way, rather than being stopped by a backup left by the
        ' first, and the contract and its line stay as they were.
        Assert.False(SBOTools.UnLinkServiceContract("3"))
        Assert.Contains("refusé", SBOTools.LastErrorString)
        Assert.Equal("S|PUMP", SBOTools.GetSelect("SELECT ContractType||'|'||ItemCode FROM OCTR JOIN CTR1 USING (ContractID)"))
    End Sub
End Class
