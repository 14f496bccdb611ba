' Form size and position kept in the registry and applied to forms and form XML.
Public Class FormSettingsTests
    ''' <summary>
    ''' Item i1 lies outside the 300 by 200 form. The limits the tests expect, 410 and 270, equal
    ''' its right edge (10+400) and its bottom (250+20).
    ''' </summary>
    Private Const FormXml As String = "<Application><forms><action type=""add""><form uid=""L14F"" FormType=""L14F"" BorderStyle=""0"" visible=""1"" left=""0"" top=""0"" width=""300"" height=""200"">" &
        "<items><action type=""add""><item uid=""i1"" type=""16"" left=""10"" top=""250"" width=""400"" height=""20""/></action></items></form></action></forms></Application>"

    ''' <summary>
    ''' Each call parses a fresh document, so settings written into one copy never carry over into
    ''' the next test step.
    ''' </summary>
    Private Shared Function Xml() As Xml.XmlDocument
        Dim x As New Xml.XmlDocument
        x.LoadXml(FormXml)
        Return x
    End Function

    Private Shared Function Attr(x As Xml.XmlDocument, ParamArray names() As String) As String
        Return String.Join(",", names.Select(Function(n) x.SelectSingleNode("/Application/forms/action/form/@" & n).Value))
    End Function

    ''' <summary>
    ''' Each test uses a GUID-suffixed application name, so its keys are removed from both hives
    ''' afterwards; False keeps a missing key from raising.
    ''' </summary>
    Private Shared Sub Clean(app As String)
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\" & app, False)
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("Software\" & app, False)
    End Sub

    <Fact> Sub LoadFormWithSettings_CentersThenSavedPositionComesBackInTheXML()
        TestCompany.Connect("L14")
        Dim app = "L14" & Guid.NewGuid.ToString("N")
        Dim f = SBOTools.LoadFormWithSettings(app, Xml())
        ' With nothing saved yet, the form comes up visible and centered at 490,412, and its
        ' limits are raised to fit item i1.
        Assert.Equal("True,490,412,410,270", String.Join(",", f.Visible, f.Left, f.Top, f.MaxWidth, f.MaxHeight))
        f.Left = 10 : f.Top = 20
        SBOTools.FormSaveSettings(app, "L14F")
        f.Close()
        ' The second load finds the position saved just before and uses it instead of centering.
        f = SBOTools.LoadFormWithSettings(app, Xml())
        Assert.Equal("10,20", f.Left & "," & f.Top)
        Dim x = Xml()
        SBOTools.FormXMLLoadSettings(app, x)
        SBOTools.FormXMLSetVisible(x, False)
        ' Only left and top come from the saved settings: width stays at the XML's 300, and the
        ' visibility call writes 0.
        Assert.Equal("10,20,300,0", Attr(x, "left", "top", "width", "visible"))
        Clean(app)
    End Sub

    <Fact> Sub FormSettings_RulesOfSavingAndLoading()
        TestCompany.Connect("L14B")
        SBOTools.UI.SBOApp = SBOTools.SBOapp
        Dim app = "L14" & Guid.NewGuid.ToString("N")
        SBOTools.SBOapp.LoadBatchActions(FormXml)
        Dim f = SBOTools.SBOforms.Item("L14F")
        ' A centered form keeps no position; a minimized one nothing at all.
        f.Left = 490 : f.Top = 412
        SBOTools.FormSaveSettings(app, "L14F")
        ' Saving a form still at the centered position records state 2 and no X coordinate, so the
        ' default "-" comes back.
        Assert.Equal({"2", "-"}, {ObsaTix.Objets.LocalGetSetting(app, "FormsStates", "L14F"), ObsaTix.Objets.LocalGetSetting(app, "FormsSettings", "L14F.X", "-")})
        f.Left = 7 : f.State = SAPbouiCOM.BoFormStateEnum.fs_Minimized
        SBOTools.FormSaveSettings(app, "L14F", False, True, "K")
        ' The call with key K saves into the global settings, which GlobalGetSetting reads. A
        ' minimized form leaves nothing there.
        Assert.Equal("-", ObsaTix.Objets.GlobalGetSetting(app, "FormsStates", "K", "-"))
        f.State = SAPbouiCOM.BoFormStateEnum.fs_Restore
        SBOTools.FormSaveSettings(app, "L14F", False, True, "K")
        Dim x = Xml()
        SBOTools.FormXMLLoadSettings(app, x, True, True, "K")
        ' Once the form is restored, the same K save keeps left 7 and the unchanged top 412, and
        ' loading with the same arguments writes them into the XML.
        Assert.Equal("7,412", Attr(x, "left", "top"))
        ' A form saved maximized opens maximized.
        f.State = SAPbouiCOM.BoFormStateEnum.fs_Maximized
        SBOTools.FormSaveSettings(app, "L14F")
        f.State = SAPbouiCOM.BoFormStateEnum.fs_Restore
        SBOTools.FormLoadSettings(app, "L14F")
        Assert.Equal(SAPbouiCOM.BoFormStateEnum.fs_Maximized, f.State)
        ' Each load of a form file gets a new UID, and items past the client area raise its limits.
        Dim u1 = SBOTools.UI.Forms.LoadFromXML("frmSelect.srf"), u2 = SBOTools.UI.Forms.LoadFromXML("frmSelect.srf")
        Assert.NotEqual(u1, u2)
        Assert.StartsWith("IXVINOR_frmSelect", u2)
        SBOTools.UI.Forms.Resize(f, 100, 150)
        ' Resizing below the content leaves the limits that were computed from item i1 untouched.
        Assert.Equal("100,150,410,270", String.Join(",", f.Width, f.Height, f.MaxWidth, f.MaxHeight))
        Clean(app)
    End Sub
End Class
