' Menus of an add-on.
Public Class MenuTests
    <Fact> Sub Menus_AddReplaceEnableAndRemoveAnAddOnMenu()
        TestCompany.Connect()
        ' UI.Menus works through UI.SBOApp, so it is set to the connected application first.
        SBOTools.UI.SBOApp = SBOTools.SBOapp
        Dim m = SBOTools.SBOapp.Menus.Item("43520").SubMenus
        Dim p = SBOTools.UI.Menus.Add(m, "L22", "Mon add-on", SAPbouiCOM.BoMenuType.mt_POPUP)
        SBOTools.UI.Menus.Add(p.SubMenus, "L22_1", "Action", SAPbouiCOM.BoMenuType.mt_STRING)
        SBOTools.UI.Menus.Enable(p.SubMenus, "L22_1", False)
        Assert.False(p.SubMenus.Item("L22_1").Enabled)
        ' Adding an ID that already exists returns that menu. By default its text is replaced,
        ' while False as the sixth argument keeps Action 2 on the next call.
        Assert.Equal("Action 2", SBOTools.UI.Menus.Add(p.SubMenus, "L22_1", "Action 2", 0).String)
        Assert.Equal("Action 2", SBOTools.UI.Menus.Add(p.SubMenus, "L22_1", "Action 3", 0, , False).String)
        ' The search finds L22_1 even though it sits one level down, under the popup.
        Assert.True(SBOTools.UI.Menus.Exists(m, "L22_1"))
        SBOTools.ShowMenus()
        SBOTools.UI.Menus.RemoveIfExists(p.SubMenus, "L22_1")
        ' A second removal of the same ID does nothing.
        SBOTools.UI.Menus.RemoveIfExists(p.SubMenus, "L22_1")
        Assert.False(SBOTools.UI.Menus.Exists(m, "L22_1"))
        SBOTools.UI.Menus.Remove(m, p)
        Assert.False(SBOTools.UI.Menus.Exists(m, "L22"))
    End Sub

    <Fact> Sub Menus_NoParentDoesNothingAndAnUncheckedDuplicateThrows()
        TestCompany.Connect()
        SBOTools.UI.SBOApp = SBOTools.SBOapp
        ' With a Nothing parent every call does nothing, and Add returns Nothing.
        Assert.Null(SBOTools.UI.Menus.Add(Nothing, "L22", "x", 0))
        Assert.False(SBOTools.UI.Menus.Exists(Nothing, "L22"))
        SBOTools.UI.Menus.Enable(Nothing, "L22", False)
        SBOTools.UI.Menus.RemoveIfExists(Nothing, "L22")
        Dim m = SBOTools.SBOapp.Menus.Item("43520").SubMenus
        SBOTools.UI.Menus.Add(m, "L22", "x", 0)
        ' True as the last argument turns a duplicate Add, or an Enable of an unknown ID, into an
        ' exception.
        Assert.ThrowsAny(Of Exception)(Sub() SBOTools.UI.Menus.Add(m, "L22", "y", 0, , , True))
        Assert.ThrowsAny(Of Exception)(Sub() SBOTools.UI.Menus.Enable(m, "L22_9", False, True))
    End Sub
End Class
