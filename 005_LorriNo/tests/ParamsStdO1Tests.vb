' Eco-fees DEEE/SORECOP (SBOTools.ParamsStdO1): install, fret code, prices and amounts.
Public Class ParamsStdO1Tests
    <Fact> Sub Install_ThenFretCodesPricesAndAmounts()
        TestCompany.Connect("L35")
        TestCompany.Exec("CREATE TABLE OITM (ItemCode NVARCHAR(50), BWeight1 FLOAT)", "CREATE TABLE OEXD (ExpnsCode INTEGER, ExpnsName NVARCHAR(20))")
        Dim Res As Boolean
        ' The call asks for UDO management, but the prompt is answered with the UDT option.
        WithDialogs(Sub() Res = SBOTools.ParamsStdO1.CheckInstall_DEEESORECOP_OR_ECOTAXEV2(True, clsEcotaxe.en_EcotaxeManagement.Ecotaxe_UDO),
                    Sub(f)
                        CType(f, frmEcotaxePromptManagement).rbUDT.Checked = True
                        CType(f, frmEcotaxePromptManagement).bOk.PerformClick()
                    End Sub)
        Assert.True(Res)
        ' The install fills four DEEE rows and two SORECOP rows.
        Assert.Equal("4", SBOTools.GetSelect("SELECT COUNT(*) FROM ""@OPT1_DEEE"""))
        Assert.Equal("2", SBOTools.GetSelect("SELECT COUNT(*) FROM ""@OPT1_SORECOP"""))
        ' Once the tables are there, a second check with False as its first argument returns
        ' False.
        Assert.False(SBOTools.ParamsStdO1.CheckInstall_DEEESORECOP_OR_ECOTAXEV2(False, clsEcotaxe.en_EcotaxeManagement.DEEE_SORECOP_UDT))

        TestCompany.Exec("INSERT INTO OEXD VALUES (1, 'DEEE', 'DEEE'), (2, 'SORECOP', 'SORECOP')",
                         "INSERT INTO OITM VALUES ('FRIGO', 50, 'D_GEMF', NULL, NULL), ('PAM', 0.125, 'D_PAM', 'S_DD', NULL), ('CLE', 0.01, NULL, 'S_CLE', 32)")
        ' The SORECOP fret code is the ExpnsCode of the OEXD row named SORECOP, which is 2.
        Assert.Equal(2, SBOTools.ParamsStdO1.GetFretCode(SBOTools.ParamsStdO1.en_ParamStdO1Type.SORECOP))
        Assert.Equal(13, SBOTools.ParamsStdO1.GetDEEEPriceForItm("FRIGO"))
        Assert.Equal(0.0625, SBOTools.ParamsStdO1.GetDEEEPriceForItm("PAM"))
        ' Two units at 0.0625 make 0.125, yet the expected amount is 0.12.
        Assert.Equal(0.12, SBOTools.ParamsStdO1.GetDEEEAmountForItm("PAM", 2))
        Assert.Equal(0, SBOTools.ParamsStdO1.GetDEEEPriceForItm("CLE"))
        Assert.Equal(4, SBOTools.ParamsStdO1.GetSORECOPPriceForItm("PAM"))
        ' Three units give 9.6, which is 3.2 each.
        Assert.Equal(9.6, SBOTools.ParamsStdO1.GetSORECOPAmountForItm("CLE", 3))
    End Sub

    ''' <summary>Runs pAction while a timer answers the windows it opens: the metadata confirmation is accepted, pAnswer gets the eco-tax dialogs, others (message boxes) are closed.</summary>
    Friend Shared Sub WithDialogs(pAction As Action, Optional pAnswer As Action(Of Windows.Forms.Form) = Nothing)
        ' Polls every 100 ms. The open forms are copied to an array first, because closing a form
        ' changes OpenForms while it is being walked.
        Dim T As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler T.Tick, Sub()
                               For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToArray
                                   If TypeOf f Is frmConfirmeMetaData Then
                                       f.DialogResult = Windows.Forms.DialogResult.OK
                                   ElseIf f.GetType.Name.StartsWith("frmEcotaxe") Then
                                       ' pAnswer is called for every eco-tax dialog, so a caller
                                       ' whose action opens one must pass it.
                                       pAnswer(f)
                                   Else
                                       f.Close()
                                   End If
                               Next
                           End Sub
        T.Start()
        Try
            pAction()
        Finally
            ' The timer is disposed even when pAction throws, so it cannot answer the dialogs of
            ' later tests.
            T.Dispose()
        End Try
    End Sub
End Class
