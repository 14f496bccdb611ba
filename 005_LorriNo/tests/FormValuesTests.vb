' Values of the items of forms loaded from form XML.
Public Class FormValuesTests
    Inherits SBOTools

    ''' <summary>
    ''' Form F1 carries color, width and height next to its client sizes. It has one item of each
    ''' kind, bound to user data sources UC, UO and UP, and a grid over data table DT. F2 shares
    ''' F1's form type, so lookups by type have two candidates.
    ''' </summary>
    Private Const Srf As String = "<Application><forms><action type='add'>" &
        "<form uid='F1' FormType='60001' color='5' width='300' height='200' client_width='290' client_height='190'><datasources>" &
        "<dbdatasources><action type='add'><datasource tablename='OCRD'/></action></dbdatasources>" &
        "<userdatasources><action type='add'><datasource uid='UC' type='0'/><datasource uid='UO' type='0'/><datasource uid='UP' type='6'/></action></userdatasources>" &
        "<DataTables><DataTable Uid='DT'><Columns><Column Uid='N' Type='6'/><Column Uid='S' Type='1'/></Columns></DataTable></DataTables></datasources>" &
        "<items><action type='add'><item uid='1' type='4'/><item uid='8' type='16'/><item uid='S' type='8'><specific caption='Static'/></item>" &
        "<item uid='B' type='4'><specific caption='Go'/></item><item uid='K' type='121'/><item uid='P' type='117'/>" &
        "<item uid='C' type='113'><specific><databind databound='1' table='' alias='UC'/><ValidValues><action type='add'><ValidValue value='A' description='a'/></action></ValidValues></specific></item>" &
        "<item uid='O' type='122'><specific val_on='1'><databind databound='1' table='' alias='UO'/></specific></item>" &
        "<item uid='M' type='127'><specific><columns><action type='add'><column uid='c'/></action></columns></specific></item>" &
        "<item uid='G' type='128'><specific DataTable='DT'/></item></action></items></form>" &
        "<form uid='F2' FormType='60001' width='300' client_width='290'/></action></forms></Application>"

    ''' <summary>
    ''' Writes the XML to the folder Connect returns, cleans it through LoadAndCleanSRF and loads
    ''' the cleaned text, so the form in the application matches the returned document.
    ''' </summary>
    Private Function Load() As Xml.XmlDocument
        Dim f = IO.Path.Combine(TestCompany.Connect(), "f.srf")
        IO.File.WriteAllText(f, Srf)
        Load = LoadAndCleanSRF(f)
        SBOapp.LoadBatchActions(Load.InnerXml)
    End Function

    Private Function Item(pUID As String) As Object
        Return SBOforms.Item("F1").Items.Item(pUID).Specific
    End Function

    <Fact> Sub FormValues_AreSetAndReadOnEachKindOfItem()
        Dim A = Load().SelectSingleNode("//form").Attributes
        ' Cleaning drops color and width but keeps client_width; And evaluates all three checks.
        Assert.True(A("color") Is Nothing And A("width") Is Nothing And A("client_width") IsNot Nothing)
        SetValEditText("F1", "8", "x")
        SetValDataSource("F1", "UC", "A")
        SetValCheckBox("F1", "K", True)
        SetValOption("F1", "O", "1")
        SetValDataSource("F1", "UP", 12.5)
        SetValEditText("F1", "M", "c", 1, "m")
        ' GetValItem reads each kind its own way: the text of an edit, the caption of a static or
        ' button, the selected value of a combo, True for a checked box, the option's value, and
        ' an empty string for the picture.
        Assert.Equal({"x", "Static", "Go", "A", "True", "1", ""}, {"8", "S", "B", "C", "K", "O", "P"}.Select(Function(i) GetValItem("F1", i)))
        ' UP is a type 6 data source, so 12.5 is read back formatted with two decimals.
        Assert.Equal("12.50", GetValDataSource("F1", "UP"))
        Assert.Equal("m", Item("M").Columns.Item("c").Cells.Item(1).Specific.Value)
        SetValOption("F1", "O", False)
        Assert.Equal("", GetValOption("F1", "O"))
        ' With the trailing True the value is not written at once, which is why the loop below
        ' polls for up to five seconds.
        SetValEditText("F1", "8", "later", True)
        SetValEditText("F1", "M", "c", 2, "later", True, 50)
        Dim T = Now.AddSeconds(5)
        ' And binds tighter than Or, so the loop stops when both values have arrived or when the
        ' deadline passes.
        Do Until GetValEditText("F1", "8") = "later" And Item("M").Columns.Item("c").Cells.Item(2).Specific.Value = "later" Or Now > T
            Threading.Thread.Sleep(20)
        Loop
        Assert.True(Now < T)
        ClearComboBox(Item("C"))
        ClearComboBoxColumn(Item("G").Columns.Item(1))
        Assert.Equal(0, Item("C").ValidValues.Count + Item("G").Columns.Item(1).ValidValues.Count)
        ' Column N, of type 6, becomes right-justified, while the text column S does not.
        SetRightJustifiedColumns(Item("G"))
        Assert.True(Item("G").Columns.Item(0).RightJustified And Not Item("G").Columns.Item(1).RightJustified)
    End Sub

    <Fact> Sub Forms_AreFoundWaitedReloaded_AndErrorsGiveEmptyValues()
        Load()
        Assert.True(FormExists("F2") And Not FormExists("F3"))
        Assert.True(FormTypeExists("60001") And Not FormTypeExists("60002"))
        ' F2 was loaded after F1, so it is the last form of type 60001.
        Assert.Equal("F2", GetLastFormByType("60001").UniqueID)
        Assert.True(WaitForm("60001", True))
        Assert.False(WaitForm("60002", False, 1))
        ' The table name matches despite the leading space and lower case; F2 has no DB data
        ' source at all.
        Assert.True(DBSourceExists("F1", " ocrd") And Not DBSourceExists("F1", "OITM") And Not DBSourceExists("F2", "OCRD"))
        SBOforms.Item("F1").Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE
        SetValEditText("F1", "8", "42")
        TestCompany.Exec("CREATE TABLE OCRD (CardCode)") ' find mode reads the form's DB data source
        ' Reloading a form that is in view mode brings it back in OK mode, with the edit value
        ' kept.
        ReLoadForm("F1")
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_OK_MODE, SBOforms.Item("F1").Mode)
        Assert.Equal("42", GetValEditText("F1", "8"))
        Assert.Equal("", GetValDataSource("F1", "NONE", False))
        ' With False the failure raises nothing: the call returns an empty string and records its
        ' name and arguments in LastErrorSource.
        Assert.Equal("SBOTools.GetValDataSource(F1,NONE)", LastErrorSource)
        SetValDataSource("F1", "NONE", 1, False)
        Assert.Equal("SBOTools.SetValDataSource(F1,NONE,1)", LastErrorSource)
        ' An unknown form also yields an empty string.
        Assert.Equal("", GetValEditText("F3", "8"))
        Dim X As New Xml.XmlDocument
        X.LoadXml("<Application><forms><action><form width='1' client_width='1' client_height=''/></action></forms></Application>")
        ' With client_height empty, the form keeps its width attribute.
        Assert.NotNull(CleanSRF(X).SelectSingleNode("//form/@width"))
    End Sub
End Class
