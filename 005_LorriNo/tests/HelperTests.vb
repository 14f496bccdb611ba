' Combo, grid and data table helpers.
Public Class HelperTests
    ''' <summary>A form with a combo box and a grid grouped on its first column, over T's rows.</summary>
    Private Shared Function LoadForm() As SAPbouiCOM.Form
        ' T gives group A with rows 1 and 2 and group B with row 3. User field Kind on OCRD has
        ' the single valid value C/Client, and Note has none.
        TestCompany.Connect()
        SBOTools.UI.SBOApp = SBOTools.SBOapp
        SBOTools.SBOcomp.UseTrusted = True
        TestCompany.Exec("CREATE TABLE T (G TEXT, N INTEGER)", "INSERT INTO T VALUES ('A', 1), ('A', 2), ('B', 3)",
                         "INSERT INTO CUFD (TableID, FieldID, AliasID, TypeID) VALUES ('OCRD', 0, 'Kind', 'A'), ('OCRD', 1, 'Note', 'A')", "INSERT INTO UFD1 VALUES ('OCRD', 0, 0, 'C', 'Client')")
        SBOTools.SBOapp.LoadBatchActions("<Application><forms><action type=""add""><form uid=""F24""><datasources><DataTables><DataTable Uid=""DT""><Query>SELECT G, N FROM T ORDER BY G, N</Query></DataTable><DataTable Uid=""DT2""/></DataTables></datasources>" &
            "<items><action type=""add""><item uid=""cb"" type=""113""/><item uid=""gr"" type=""128""><specific DataTable=""DT"" CollapseLevel=""1""/></item></action></items></form></action></forms></Application>")
        Return SBOTools.SBOforms.Item("F24")
    End Function

    ''' <summary>
    ''' Joins each valid value with its description, so value 1 with description A reads 1A.
    ''' </summary>
    Private Shared Function Vals(v As Object) As String
        Return String.Join(",", Enumerable.Range(0, v.Count).Select(Function(i) v.Item(i).Value & v.Item(i).Description))
    End Function

    <Fact> Sub ComboBoxes_LoadTheValuesOfAQueryOrAUserField()
        Dim f = LoadForm(), cb = f.Items.Item("cb").Specific, col = f.Items.Item("gr").Specific.Columns.Item("G")
        SBOTools.UI.ComboBox.LoadValidValuesByXML("F24", "cb", "SELECT N, G FROM T")
        SBOTools.UI.ComboBox.LoadUDFValidValuesByXML("F24", "cb", "OCRD", "Kind", True)
        ' The query fills value and description from its two columns, and the user-field load with
        ' True adds C after them.
        Assert.Equal("1A,2A,3B,CClient", Vals(cb.ValidValues))
        SBOTools.UI.ComboBox.LoadValidValuesByInLine(cb, "SELECT G FROM T WHERE N = 3")
        SBOTools.UI.ComboBox.LoadUDFValidValuesByInLine(cb, "OCRD", "Kind", True)
        ' A one-column query serves as both value and description, and the query load drops the
        ' earlier list before filling.
        Assert.Equal("BB,CClient", Vals(cb.ValidValues))
        SBOTools.UI.Grid.LoadValidValuesByInLine(col, "SELECT DISTINCT G FROM T")
        SBOTools.UI.Grid.LoadUDFValidValuesByInLine(col, "OCRD", "Kind", True)
        Assert.Equal("AA,BB,CClient", Vals(col.ValidValues))
        ' An item that does not exist makes the load throw. The test then removes the debug file
        ' named after that item.
        Assert.ThrowsAny(Of Exception)(Sub() SBOTools.UI.ComboBox.LoadValidValuesByXML("F24", "zz", "SELECT G FROM T", True))
        IO.File.Delete("c:\dbg_LoadValidValues_zz.xml")
    End Sub

    <Fact> Sub Grid_CollapseLevelLeavesColumnsAndSizes()
        Dim g As SAPbouiCOM.Grid = LoadForm().Items.Item("gr").Specific
        ' With no row selected the level is -1; row 1 is at level 0.
        Assert.Equal(-1, SBOTools.UI.Grid.GetRowCollapseLevel(g))
        Assert.Equal(0, SBOTools.UI.Grid.GetRowCollapseLevel(g, 1))
        g.Rows.Expand(0)
        g.Rows.SelectedRows.Add(0)
        Assert.Equal(0, SBOTools.UI.Grid.GetRowCollapseLevel(g))
        ' After group A is expanded, its rows follow it. Row 2 is therefore a leaf at level 1,
        ' while the selected group row 0 is at level 0.
        Assert.Equal(1, SBOTools.UI.Grid.GetRowCollapseLevel(g, 2))
        Assert.Equal(1, SBOTools.UI.Grid.GetLeafOfRow(g, 0))
        ' GetLeafOfRow gives 1 for the expanded group row 0 and 0 for the collapsed group B, now
        ' at row 3.
        Assert.Equal(0, SBOTools.UI.Grid.GetLeafOfRow(g, 3))
        SBOTools.UI.Grid.EditableAllColumns(g, False)
        Assert.False(g.Columns.Item(1).Editable)
        SBOTools.UI.Grid.SetColumnsSize(g, "50,70")
        ' Widths are given and read back as a comma list; an empty list throws.
        Assert.Equal("50,70", SBOTools.UI.Grid.GetColumnsSizes(g))
        Assert.ThrowsAny(Of Exception)(Sub() SBOTools.UI.Grid.SetColumnsSize(g, ""))
    End Sub

    <Fact> Sub DataTable_CopyFromATableOfTheFormOrOfDotNet()
        Dim f = LoadForm(), t = f.DataSources.DataTables.Item("DT2")
        Dim dt As New SBOTools.UI.DataTable("F24", "DT2")
        dt.SpecificColFormat.Add("N", SAPbouiCOM.BoFieldsType.ft_Float)
        dt.CopyFrom(f.DataSources.DataTables.Item("DT"))
        Assert.Equal("B", t.GetValue("G", 2))
        ' SpecificColFormat forces N to Float, while the values are copied row by row, so row 2
        ' holds B.
        Assert.Equal(SAPbouiCOM.BoFieldsType.ft_Float, t.Columns.Item("N").Type)
        Dim s As New Data.DataTable
        For Each c In {GetType(Date), GetType(Double), GetType(Integer), GetType(String), GetType(String)}
            s.Columns.Add(Nothing, c)
        Next
        s.Columns(3).MaxLength = 5
        s.Rows.Add(#3/5/2024#, 12.5, 4, "ab'c", "m") : s.Rows.Add()
        ' The format override is cleared so that each column type follows the .NET type alone.
        dt.SpecificColFormat.Clear()
        dt.CopyFrom(s)
        ' Date, Float, Integer, AlphaNumeric (5), Text
        Assert.Equal("3,6,5,1,2 5", String.Join(",", Enumerable.Range(0, 5).Select(Function(i) CInt(t.Columns.Item(i).Type))) & " " & t.Columns.Item(3).MaxLength)
        ' Date maps to 3, Double to 6, Integer to 5, a String with MaxLength 5 to alphanumeric 1
        ' of size 5, and an unbounded String to text 2. The empty row reads back as the default
        ' date, zeros and empty strings, and the apostrophe survives.
        Assert.Equal({#3/5/2024#, 12.5, 4, "ab'c", "m", #12/31/1899#, 0.0, 0, "", ""}, Enumerable.Range(0, 10).Select(Function(i) t.GetValue(i Mod 5, i \ 5)))
    End Sub

    <Fact> Sub ComboBoxes_AUserFieldWithoutValuesAddsNone()
        Dim cb = LoadForm().Items.Item("cb").Specific
        SBOTools.UI.ComboBox.LoadUDFValidValuesByXML("F24", "cb", "OCRD", "Note")
        SBOTools.UI.ComboBox.LoadUDFValidValuesByInLine(cb, "OCRD", "Note", True)
        ' A user field with no valid values leaves the combo empty through either loader.
        Assert.Equal(0, cb.ValidValues.Count)
    End Sub
End Class
