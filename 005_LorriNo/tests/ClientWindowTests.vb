' The client window.
Public Class ClientWindowTests
    ''' <summary>
    ''' Once the menu has run, this adds a form of type 149 with items 8 and 1, its uid numbered by
    ''' the open form count so that each call makes a new uid; OpenDevis activates this menu and
    ''' looks for the quotation in the form that appears.
    ''' </summary>
    Private Shared Sub OpenQuotationForm(ByRef e As SAPbouiCOM.MenuEvent, ByRef b As Boolean)
        If e.MenuUID = "2049" AndAlso Not e.BeforeAction Then SBOTools.SBOapp.LoadBatchActions("<Application><forms><action type=""add""><form uid=""Q" & SBOTools.SBOforms.Count & """ FormType=""149""><items><action type=""add""><item uid=""8"" type=""16""/><item uid=""1"" type=""4""/></action></items></form></action></forms></Application>")
    End Sub

    <Fact> Sub OpenDevis_FindsTheQuotationInTheFormTheMenuOpens()
        TestCompany.Connect()
        SBOTools.UI.SBOApp = SBOTools.SBOapp
        TestCompany.Exec("CREATE TABLE OQUT (DocEntry INTEGER, DocNum INTEGER)", "INSERT INTO OQUT VALUES (7, 1007)")
        AddHandler SBOTools.SBOapp.MenuEvent, AddressOf OpenQuotationForm
        ' DocEntry 7 exists, so item 8 of the opened form shows its DocNum, 1007, and the form is
        ' in OK mode.
        Dim f = SBOTools.SBOforms.Item(SBOTools.UI.OpenDevis(7))
        Assert.Equal("1007", f.Items.Item("8").Specific.Value)
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_OK_MODE, f.Mode)
        ' DocEntry 8 has no row, so the opened form stays in find mode.
        f = SBOTools.SBOforms.Item(SBOTools.UI.OpenDevis(8))
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_FIND_MODE, f.Mode)
        RemoveHandler SBOTools.SBOapp.MenuEvent, AddressOf OpenQuotationForm
        ' With the handler removed the menu opens no quotation form; with only a type 139 form
        ' added, OpenDevis returns an empty string.
        SBOTools.SBOforms.Add("139")
        Assert.Equal("", SBOTools.UI.OpenDevis(7))
    End Sub

    ' No client process runs here, so no window is activated; the title is put back.
    <Fact> Sub SetFocusToB1_PutsBackTheTitle()
        TestCompany.Connect()
        SBOTools.UI.SBOApp = SBOTools.SBOapp
        SBOTools.SBOapp.Desktop.Title = "B1"
        SBOTools.UI.SetFocusToB1()
        Assert.Equal("B1", SBOTools.SBOapp.Desktop.Title)
    End Sub
End Class
