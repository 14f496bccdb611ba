' WinForms lists filled from the server types and the company's tables.
Public Class ListFillerTests
    <Fact> Sub ListFillers_FillEmptyListsOnly()
        TestCompany.Connect("L20")
        TestCompany.Exec("CREATE TABLE OWHS (WhsCode TEXT, WhsName TEXT)", "INSERT INTO OWHS VALUES ('01', 'Main'), ('02', 'Annex')",
                         "CREATE TABLE OPLN (ListName TEXT)", "INSERT INTO OPLN VALUES ('Base'), ('Promo')",
                         "INSERT INTO CUFD (TableID, FieldID, AliasID, Descr) VALUES ('OCRD', 0, 'Zone', 'Zone'), ('OITM', 0, 'Size', 'Size')")
        Dim cb As New Windows.Forms.ComboBox, hana As New Windows.Forms.ComboBox, lp As New Windows.Forms.ComboBox
        ' The second call passes HANA to a list that is already filled, and the check below shows
        ' it adds nothing, so a filler only fills an empty list.
        SBOTools.CBLoadServerType(cb)
        SBOTools.CBLoadServerType(cb, SBOTools.SupportedServerType.HANA)
        SBOTools.CBLoadServerType(hana, SBOTools.SupportedServerType.HANA)
        Assert.Equal("MSSQL,MSSQL2005,MSSQL2008,MSSQL2012,MSSQL2014,MSSQL2016,MSSQL2017,MSSQL2019|HANADB", String.Join(",", cb.Items.Cast(Of String)) & "|" & String.Join(",", hana.Items.Cast(Of String)))
        Dim st As New Windows.Forms.CheckedListBox, zu As New Windows.Forms.CheckedListBox
        SBOTools.CLBLoadStores(st)
        ' Only CUFD rows for table OCRD are listed, by their description, so Zone appears and Size
        ' does not.
        SBOTools.CLBLoadZU(zu, "OCRD")
        ' Warehouses are listed by WhsName, and the repeated price-list call leaves Base and Promo
        ' only once.
        SBOTools.CBLoadListePrix(lp)
        SBOTools.CBLoadListePrix(lp)
        Assert.Equal("Main,Annex|Zone|Base,Promo", String.Join(",", st.Items.Cast(Of String)) & "|" & String.Join(",", zu.Items.Cast(Of String)) & "|" & String.Join(",", lp.Items.Cast(Of String)))
    End Sub
End Class
