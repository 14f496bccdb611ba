' Grid row selection, grids and recordsets as data tables.
Public Class GridTests
    Inherits SBOTools

    ''' <summary>
    ''' T has four rows, and only the first has a date. Grid G shows columns A and S in selection
    ''' mode 1.
    ''' </summary>
    Private Function Grid() As SAPbouiCOM.Grid
        TestCompany.Connect()
        TestCompany.Exec("CREATE TABLE T (A INT, S NVARCHAR(10), D DATETIME)", "INSERT INTO T VALUES (1,'a','2024-01-31'),(2,'b',NULL),(3,'c',NULL),(4,'d',NULL)")
        SBOapp.LoadBatchActions("<Application><forms><action type='add'><form uid='G1'><datasources><DataTables><DataTable Uid='DT'><Query>SELECT A, S FROM T</Query></DataTable></DataTables></datasources>" &
            "<items><action type='add'><item uid='G' type='128'><specific DataTable='DT' SelectionMode='1'/></item></action></items></form></action></forms></Application>")
        Return SBOforms.Item("G1").Items.Item("G").Specific
    End Function

    ''' <summary>
    ''' Feeds SelectGridRow a synthetic item event that carries only the row and the key modifiers,
    ''' then reports the resulting selection.
    ''' </summary>
    Private Function Click(G As SAPbouiCOM.Grid, pRow As Integer, Optional pModifiers As Integer = 0) As String
        SelectGridRow(G, New SAPbouiCOM.ItemEvent With {.Row = pRow, .Modifiers = pModifiers})
        Return Selection(G)
    End Function

    Private Function Selection(G As SAPbouiCOM.Grid) As String
        Return String.Join(",", Enumerable.Range(0, G.Rows.SelectedRows.Count).Select(Function(i) G.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)))
    End Function

    <Fact> Sub Grid_SelectsTheClickedRow_AndGridAndRecordsetBecomeDataTables()
        Dim G = Grid()
        Assert.Equal("2", Click(G, 2))
        ' A negative row clears the selection.
        Assert.Equal("", Click(G, -1))
        Dim T = GridToDataTable(G)
        Assert.Equal({GetType(Integer), GetType(String)}, T.Columns.Cast(Of Data.DataColumn).Select(Function(c) c.DataType))
        Assert.Equal("4d", T.Rows(3)("A") & T.Rows(3)("S"))
        Dim Rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Rs.DoQuery("SELECT A, S, D FROM T")
        Rs.MoveNext()
        ' The recordset was moved past its first row, yet all four rows come out, with INT read as
        ' Double and DATETIME read as Date.
        T = RecordsetToDatatable(Rs)
        Assert.Equal({GetType(Double), GetType(String), GetType(Date)}, T.Columns.Cast(Of Data.DataColumn).Select(Function(c) c.DataType))
        Assert.Equal(4, T.Rows.Count)
        Assert.Equal(#1/31/2024#, T.Rows(0)("D"))
        TestCompany.Exec("CREATE TABLE T2 (A INT)", "INSERT INTO T2 VALUES (5)")
        Rs.DoQuery("SELECT T.S, T2.A, T.A FROM T, T2")
        ' Qualified names match case-insensitively. The bare name A gives index 1, the first
        ' column called A, and an unknown column gives -1.
        Assert.Equal({2, 1, 1, -1}, {"T.A", "t2.a", "A", "T.X"}.Select(Function(n) GetFieldIndex(n, Rs)))
    End Sub

    <Fact> Sub Grid_SingleModeKeepsModifiedClicksAndRanges_AutoModeToggles_RecursSelects()
        Dim G = Grid()
        Assert.Equal("1", Click(G, 1))
        ' Modifier 512 extends the selection from the last clicked row 1 to row 3; modifier 2 then
        ' toggles row 2 alone off.
        Assert.Equal("1,2,3", Click(G, 3, 512))
        Assert.Equal("1,3", Click(G, 2, 2))
        Assert.Equal("0", Click(G, 0))
        Assert.Equal("", Click(G, -1))
        ' With nothing selected, a range click selects nothing.
        Assert.Equal("", Click(G, 2, 512))
        SelectGridRow_Recurs(G, 2, True)
        SelectGridRow_Recurs(G, 0, True)
        ' The recursive call adds to the selection instead of replacing it, and False removes only
        ' the given row.
        Assert.Equal("0,2", Selection(G))
        SelectGridRow_Recurs(G, 2, False)
        Assert.Equal("0", Selection(G))
        G.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto
        SelectGridRow_Recurs(G, 3, True)
        Assert.Equal("3", Selection(G))
        ' In auto mode, clicking the selected row 3 deselects it.
        Assert.Equal("", Click(G, 3))
    End Sub

    <Fact> Sub Grid_RecursSelectsTheWholeTree_WhenChildrenHaveTheirOwnChildren()
        Dim G = Grid()
        G.DataTable.ExecuteQuery("SELECT 1 AS A, S FROM T WHERE A < 4")
        G.CollapseLevel = 2
        ' One group with three sub-groups of one row each: 7 rows once all are expanded.
        SelectGridRow_Recurs(G, 0, True)
        ' The query gives one A value and three S values. Selecting the top group expands
        ' everything (1 group, 3 sub-groups and 3 rows) and selects all 7.
        Assert.Equal(7, G.Rows.Count)
        Assert.Equal("0,1,2,3,4,5,6", Selection(G))
    End Sub
End Class
