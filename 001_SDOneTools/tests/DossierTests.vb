' The job file record.
Public Class DossierTests
    <Fact> Sub Dossier_AddLoadUpdate()
        NewCompany("DOSS")
        ' The record is filled with every header field so that the reload below can check each one
        ' after Add.
        Dim d As New clsDossier With {.Code = "D1", .Libelle = "Toit", .CardCode = "C1", .Contact = "Jean", .Status = "O", .DateDebut = #1/15/2024#,
                                      .Service = 1, .Responsable = 2, .Commercial = 3, .TypeDossier = "OP", .Retenue = 2.5}
        ' Only U_Zone is set as a user field: NewCompany declares it both in CUFD and in
        ' @IXVINOR_DOSSIERZU.
        d.userfields("U_Zone") = "Z1"
        d.Add()
        Dim l As New clsDossier("D1")
        ' The reload fills fields that were never set. CardName comes from OCRD row C1,
        ' ContactCode "5" is the OCPR contact of C1 that carries the Contact name, and CreateUser
        ' and CreateDate come from the connected user and today.
        Assert.Equal(("Toit", "Client Un", "5", #1/15/2024#, 1, 2.5, "manager", Today, "Z1"),
                     (l.Libelle, l.CardName, l.ContactCode, l.DateDebut, l.Service, l.Retenue, l.CreateUser, l.CreateDate, CStr(l.userfields("U_Zone"))))
        l.Libelle = "Mur"
        l.Update()
        Assert.Equal("Mur", clsDossier.GetLibelle("D1"))
        ' After Update, both the create and the update stamps hold the connected user.
        Assert.Equal("manager manager", Sel("SELECT U_CreateUser || ' ' || U_UpdateUser FROM ""@IXVINOR_DOSSIER"""))
        ' Loading a code that has no row throws, and the message names that code.
        Assert.Equal("Le dossier D2 n'a pas été trouvé", Assert.ThrowsAny(Of Exception)(Function() New clsDossier("D2")).Message)
    End Sub
End Class

Public Class DossierHelperTests
    Private Sub AddDossier(pCode As String, pCardCode As String)
        ' VB needs Call to run a member of a New expression as a statement.
        Call New clsDossier With {.Code = pCode, .CardCode = pCardCode, .Status = "O", .TypeDossier = "OP"}.Add()
    End Sub

    <Fact> Sub SharedHelpers_ReadAndUpdateTheRecords()
        NewCompany("HELP")
        AddDossier("D1", "C1")
        AddDossier("D2", "C1")
        AddDossier("D3", "C3")
        Quote(1, "C1", "OP")
        ' Quotation 2 carries contact 0, so D2 gets no contact below.
        Quote(2, "C1", "OP", pContact:=0)
        Assert.Equal(("OP", True, False), (clsDossier.GetTypeDossier("D1"), clsDossier.isExists("D1"), clsDossier.isExists("D9")))
        ' The contact is copied from the quotation with that DocEntry: D1 gets 5 from quotation 1,
        ' and D2 gets NULL from contact 0 of quotation 2.
        clsDossier.UpdateInDBContactWithQUTDocEntry("D1", 1)
        clsDossier.UpdateInDBContactWithQUTDocEntry("D2", 2)
        Assert.Equal(("5", True), (Sel("SELECT U_ContactCode FROM ""@IXVINOR_DOSSIER"" WHERE Code = 'D1'"), Sel("SELECT U_ContactCode IS NULL FROM ""@IXVINOR_DOSSIER"" WHERE Code = 'D2'") = "1"))
        ' Every job file of C1 is moved to C2, and D3 of C3 is left alone.
        clsDossier.ReplaceCardCodeInDB("C1", "C2")
        Assert.Equal("D1 C2,D2 C2,D3 C3", Sel("SELECT group_concat(Code || ' ' || U_CardCode) FROM ""@IXVINOR_DOSSIER"""))
        ' With False, no update stamp is written, so only the status comes back with no user after
        ' it.
        clsDossier.UpdateInDBStatus("D1", "C", False)
        Assert.Equal("C", Sel("SELECT U_Status || U_UpdateUser FROM ""@IXVINOR_DOSSIER"" WHERE Code = 'D1'"))
        ' With the update stamp the statement takes SQL Server's Convert(Datetime, ...getdate()...), which SQLite cannot run.
        Assert.Contains("no such column: Datetime", Assert.ThrowsAny(Of Exception)(Sub() clsDossier.UpdateInDBStatus("D1", "W")).Message)
        ' The failed statement leaves the status it had, C.
        Assert.Equal("C", Sel("SELECT U_Status FROM ""@IXVINOR_DOSSIER"" WHERE Code = 'D1'"))
    End Sub

    <Fact> Sub UserFields_DisplayedOrMandatoryInPosXOrder_NamedColumnsLeftOut()
        NewCompany("ZU")
        ' Libelle is declared in CUFD but is a named column. Oblig is mandatory with default X and
        ' has no @IXVINOR_DOSSIERZU row. Cache is neither mandatory nor displayed.
        Exec("ALTER TABLE ""@IXVINOR_DOSSIER"" ADD U_Oblig", "ALTER TABLE ""@IXVINOR_DOSSIER"" ADD U_Cache",
             "INSERT INTO CUFD (TableID, AliasID, TypeID, ""NotNull"", Dflt) VALUES ('@IXVINOR_DOSSIER', 'Libelle', 'A', 'Y', ''), ('@IXVINOR_DOSSIER', 'Oblig', 'A', 'Y', 'X'), ('@IXVINOR_DOSSIER', 'Cache', 'A', 'N', '')",
             "INSERT INTO ""@IXVINOR_DOSSIERZU"" VALUES ('Cache', 0, '', 'N', 'N')")
        Dim zu = clsDossier.GetListOfZuDossier()
        ' Only Oblig and Zone are listed. Oblig, which has no @IXVINOR_DOSSIERZU row, comes before
        ' Zone at PosX 1, and both show DisplayType ZU.
        Assert.Equal({"Oblig ZU", "Zone ZU"}, zu.Keys.Select(Function(k) zu(k).Name & " " & zu(k).DisplayType))
        Dim d As New clsDossier With {.Code = "D1", .Libelle = "Toit"}
        ' A new record starts its user fields at their CUFD default: X for Oblig, and Nothing for
        ' Zone, which has none.
        Assert.Equal({"X", Nothing}, {d.userfields("U_Oblig"), d.userfields("U_Zone")})
        d.Add()
        ' Add writes the default X and leaves U_Zone NULL.
        Assert.Equal("Toit X null", Sel("SELECT U_Libelle || ' ' || U_Oblig || ' ' || IFNULL(U_Zone, 'null') FROM ""@IXVINOR_DOSSIER"""))
    End Sub
End Class
