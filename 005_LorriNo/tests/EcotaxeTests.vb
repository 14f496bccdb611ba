' Eco-tax v2 (clsEcotaxe): install (UMD, UDO, SQL, FMS), application countries, fret code, prices, amounts, VAT codes, exclusion.
Public Class EcotaxeTests
    ''' <summary>A company on the old DEEE system (one rule changed, items linked), then the eco-tax install chosen in the prompt.</summary>
    Private Shared Function Install() As Exception
        TestCompany.Connect("L40")
        ' The cached ADO connection is cleared, so a connection made for an earlier company is not
        ' reused.
        SBOTools.SBOcomp.UseTrusted = True
        SBOTools.ADO.ADOcnSBO = Nothing
        TestCompany.Exec("CREATE TABLE OITM (ItemCode NVARCHAR(50), BWeight1 FLOAT)", "CREATE TABLE OEXD (ExpnsCode INTEGER, ExpnsName NVARCHAR(20), VatGroupI NVARCHAR(8))",
                         "CREATE TABLE OCRD (CardCode NVARCHAR(15), ECVatGroup NVARCHAR(8))", "CREATE TABLE OCRY (Code NVARCHAR(3), Name NVARCHAR(100))",
                         "CREATE TABLE OQUT (DocEntry INTEGER)", "CREATE TABLE ORDR (DocEntry INTEGER)", "CREATE TABLE OPOR (DocEntry INTEGER)", "CREATE TABLE OPQT (DocEntry INTEGER)")
        ' The old DEEE tables are installed first, run through WithDialogs.
        ParamsStdO1Tests.WithDialogs(Sub() SBOTools.ParamsStdO1.CheckInstallDEEE())
        ' These inserts have one more value than the columns created above: the DEEE install added
        ' a column to OITM and to OEXD that holds the DEEE code linked to each row, and CLE has
        ' none.
        TestCompany.Exec("UPDATE ""@OPT1_DEEE"" SET U_MontantS = 2.5 WHERE Code = 'D_ECR'", "INSERT INTO OITM VALUES ('ECR', 9, 'D_ECR'), ('PAM', 0.125, 'D_PAM'), ('CLE', 0.01, NULL)",
                         "INSERT INTO OEXD VALUES (1, 'DEEE', 'TVA20', 'DEEE'), (2, 'SORECOP', 'TVA10', 'SORECOP')", "INSERT INTO OCRY VALUES ('FR', 'France'), ('DE', 'Allemagne')")
        ' Record.Exception returns the failure instead of letting it fail the caller; the prompt
        ' form is confirmed with its OK button.
        Return Record.Exception(Sub() ParamsStdO1Tests.WithDialogs(
            Sub() SBOTools.ParamsStdO1.CheckInstall_DEEESORECOP_OR_ECOTAXEV2(True, clsEcotaxe.en_EcotaxeManagement.None, True),
            Sub(f) CType(f, frmEcotaxePromptManagement).bOk.PerformClick()))
    End Function

    <Fact> Sub CheckInstall_MovesTheDEEESystemToTheUDO_UpToTheSQLServerCatalog()
        ' The install goes as far as a query on SQL Server's sys.objects, which the company file
        ' lacks; the asserts below check what was done before that point.
        Assert.Contains("sys.objects", Install().Message)
        Assert.Equal(clsEcotaxe.en_EcotaxeManagement.Ecotaxe_UDO, clsEcotaxe.GetEcotaxeManagementInCompany(SBOTools.SBOcomp))
        ' After the move the UDO header table holds six codes.
        Assert.Equal("6", SBOTools.GetSelect("SELECT COUNT(*) FROM ""@OPT1_ECOTAXE"""))
        ' The 2.5 that was changed on the old rule is carried into the line table.
        Assert.Equal("2.5", SBOTools.GetSelect("SELECT U_MontantS FROM ""@OPT1_ECOTAXEL"" WHERE Code = 'D_ECR'"))
        ' Expense codes follow the OEXD rows that were linked: 1 for D_ECR and 2 for S_CLE.
        Assert.Equal("1", SBOTools.GetSelect("SELECT U_ExpnsCode FROM ""@OPT1_ECOTAXE"" WHERE Code = 'D_ECR'"))
        Assert.Equal("2", SBOTools.GetSelect("SELECT U_ExpnsCode FROM ""@OPT1_ECOTAXE"" WHERE Code = 'S_CLE'"))
        ' Item links are moved into U_OPT1_Eco1, so PAM keeps D_PAM.
        Assert.Equal("D_PAM", SBOTools.GetSelect("SELECT U_OPT1_Eco1 FROM OITM WHERE ItemCode = 'PAM'"))
        Assert.Equal("UDO_FT_OPT1_ECOTAXE", SBOTools.GetSelect("SELECT FormID FROM CSHS"))

        ' CheckInstallFMS adds the saved queries and their form links, 32 queries and 43 links in
        ' all; the fret query reads U_OPT1_Eco2 and the document's ship-to country.
        clsEcotaxe.CheckInstallFMS()
        Dim Q As String = SBOTools.GetSelect("SELECT QString FROM OUQR WHERE QName = 'ORDR / Fret 2 (DI)'")
        Assert.Contains("""U_OPT1_Eco2""", Q)
        Assert.Contains("$[RDR12.CountryS]", Q)
        Assert.Equal("32", SBOTools.GetSelect("SELECT COUNT(*) FROM OUQR"))
        Assert.Equal("43", SBOTools.GetSelect("SELECT COUNT(*) FROM CSHS"))
    End Sub

    <Fact> Sub CountriesFretCodesPricesAmountsVatCodesAndExclusion()
        Install()
        ' CLE gets S_CLE and a storage capacity of 32; C1 has VAT group EU and flag 'Y', C2 has no
        ' group and 'N'; D_ECR gets a second line with a fixed price of 3 from a later start date.
        TestCompany.Exec("UPDATE OITM SET U_OPT1_Eco2 = 'S_CLE', U_OPT1_CAP_STOCKAGE = 32 WHERE ItemCode = 'CLE'", "INSERT INTO OCRD VALUES ('C1', 'EU', 'Y'), ('C2', NULL, 'N')",
                         "INSERT INTO ""@OPT1_ECOTAXEL"" (Code, LineId, U_DateDebut, U_TypePrix, U_MontantS) VALUES ('D_ECR', 2, '20250101', 'Fixe', 3)")
        ' For each of the first two fret entries, country index 1 is chosen and added, and then
        ' the form is closed.
        ParamsStdO1Tests.WithDialogs(Sub() clsEcotaxe.ShowApplicationCountryParams(SBOTools.ADO.ADOcnSBO),
                                         Sub(f)
                                             Dim Frm = CType(f, frmEcotaxeFretApplicationCountry)
                                             For i = 0 To 1
                                                 Frm.cbFret.SelectedIndex = i
                                                 Frm.cbPays.SelectedIndex = 1
                                                 Frm.bAjouter.PerformClick()
                                             Next
                                             Frm.Close()
                                         End Sub)
        Assert.Equal("2", SBOTools.GetSelect("SELECT COUNT(*) FROM ""@OPT1_ECOTAXEP"" WHERE U_Pays = 'FR'"))

        Dim D As New Date(2024, 6, 1)
        ' The country can be given in either of the two places: FR gives 1 in either place, DE
        ' given first gives 0, and the True flag gives 0.
        Assert.Equal(1, clsEcotaxe.GetFretCode("ECR", 1, "FR", "", False, 17))
        Assert.Equal(1, clsEcotaxe.GetFretCode("ECR", 1, "", "FR", False, 17))
        Assert.Equal(0, clsEcotaxe.GetFretCode("ECR", 1, "DE", "FR", False, 17))
        Assert.Equal(0, clsEcotaxe.GetFretCode("ECR", 1, "FR", "", True, 17))
        ' ECR's price is 2.5 before the start date of the later line and the fixed 3 after it.
        Assert.Equal(2.5, clsEcotaxe.GetUnitPrice("ECR", 1, D, "FR", "", False, 17))
        Assert.Equal(3, clsEcotaxe.GetUnitPrice("ECR", 1, New Date(2025, 6, 1), "FR", "", False, 17))
        Assert.Equal(0.0625, clsEcotaxe.GetUnitPrice("PAM", 1, D, "FR", "", False, 17))
        ' 0.12 is twice the unit price in the line above, kept to two decimals.
        Assert.Equal(0.12, clsEcotaxe.GetAmount("PAM", 1, D, "FR", "", False, 2, 17))
        ' For CLE the second argument changes the result: 2 gives 3.2 and 1 gives 0.
        Assert.Equal(3.2, clsEcotaxe.GetUnitPrice("CLE", 2, D, "FR", "", False, 22), 6)
        Assert.Equal(0, clsEcotaxe.GetUnitPrice("CLE", 1, D, "FR", "", False, 22))
        Assert.Equal("EU", clsEcotaxe.GetVatCode("C1"))
        Assert.Equal("TVA10", clsEcotaxe.GetVatCodeFromOEXD("2"))
        ' A value with an added condition gives an empty string, not a matching row.
        Assert.Equal("", clsEcotaxe.GetVatCodeFromOEXD("2 OR 1=1"))
        Assert.True(clsEcotaxe.CardCodeIsExclude("C1"))
        Assert.False(clsEcotaxe.CardCodeIsExclude("C2"))
    End Sub

    <Fact> Sub ManagementMode_IsReadInTheCompanyGiven()
        TestCompany.Connect("L40B")
        ' A second company on the same server; the mode is read in the company passed, not in
        ' SBOcomp.
        Dim Other As New SAPbobsCOM.Company With {.Server = SBOTools.SBOcomp.Server, .CompanyDB = "L40C"}
        Assert.Equal(0, Other.Connect())
        Dim T As SAPbobsCOM.UserTablesMD = Other.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        T.TableName = "OPT1_DEEE"
        Assert.Equal(0, T.Add)
        ' A bare OPT1_DEEE table counts as the old UDT system, and the same table with a UDO under
        ' the eco-tax code counts as the UDO system; the default company, which has neither, gives
        ' None.
        Assert.Equal(clsEcotaxe.en_EcotaxeManagement.DEEE_SORECOP_UDT, clsEcotaxe.GetEcotaxeManagementInCompany(Other))
        Dim U As SAPbobsCOM.UserObjectsMD = Other.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)
        U.Code = clsEcotaxe.eridUDO_Ecotaxe : U.Name = "Ecotaxe" : U.TableName = "OPT1_DEEE"
        Assert.Equal(0, U.Add)
        Assert.Equal(clsEcotaxe.en_EcotaxeManagement.Ecotaxe_UDO, clsEcotaxe.GetEcotaxeManagementInCompany(Other))
        Assert.Equal(clsEcotaxe.en_EcotaxeManagement.None, clsEcotaxe.GetEcotaxeManagementInCompany(SBOTools.SBOcomp))
    End Sub
End Class
