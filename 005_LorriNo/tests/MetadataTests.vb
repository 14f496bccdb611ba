' User tables, fields, valid values and indexes.
Public Class MetadataTests
    Inherits SBOTools

    ''' <summary>
    ''' Creates IXVINOR_T with one field F, edit size 10, holding one valid value A described as a.
    ''' Add returns 0 on success.
    ''' </summary>
    Private Sub AddTable()
        TestCompany.Connect()
        Dim T As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        T.TableName = "IXVINOR_T" : T.TableDescription = "Table"
        Assert.Equal(0, T.Add)
        Dim F As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        F.TableName = "IXVINOR_T" : F.Name = "F" : F.Description = "Field" : F.EditSize = 10
        F.ValidValues.Value = "A" : F.ValidValues.Description = "a"
        Assert.Equal(0, F.Add)
    End Sub

    <Fact> Sub Metadata_ReadsAndChangesAUserTableItsFieldAndIndex()
        AddTable()
        ' Names are matched regardless of case, and the U_ prefix of a field is accepted too, as
        ' the next line shows.
        Assert.True(UDTExists("ixvinor_t"))
        Assert.True(UDFExists("IXVINOR_T", "U_f"))
        Assert.True(UDFExists(SBOcomp.UserTables.Item("IXVINOR_T"), "F"))
        Assert.True(ValidValueExists("IXVINOR_T", "F", "a"))
        ' A key on two columns writes one UKD1 row per column, hence the count of 2.
        Assert.Equal(0, CreateIndex("IXVINOR_T", "K", "Code, Name", True))
        Assert.True(IndexExists("IXVINOR_T", "k"))
        Assert.Equal("2", GetSelect("SELECT COUNT(*) FROM UKD1"))
        Assert.Equal(0, RenameUDT("IXVINOR_T", "Renamed"))
        Assert.Equal("Renamed", GetUDTDescription("IXVINOR_T"))
        ' Renaming and resizing change the description and the size, read back as Fld and 20. F is
        ' the table's first field, with ID 0.
        Assert.Equal(0, RenameUDF("IXVINOR_T", "F", "Fld"))
        Assert.Equal(0, ResizeUDF("IXVINOR_T", "U_F", 20))
        Assert.Equal("Fld", GetUDFDescription("IXVINOR_T", "F"))
        Assert.Equal(20, GetUDFSize("IXVINOR_T", "F"))
        Assert.Equal(0, GetFieldID("IXVINOR_T", "F"))
        Assert.Equal(0, RemoveUDF("IXVINOR_T", "F"))
        Assert.False(UDFExists("IXVINOR_T", "F"))
        Assert.Equal(0, RemoveUDT("IXVINOR_T"))
        Assert.False(UDTExists("IXVINOR_T"))
    End Sub

    <Fact> Sub Metadata_UnknownNames_PrefixRule_AndTheSqlServerCatalog()
        AddTable()
        Assert.False(UDTExists("IXVINOR_X"))
        Assert.False(ValidValueExists("IXVINOR_T", "F", "B"))
        Assert.Null(GetUDTDescription("NONE"))
        Assert.Null(GetUDFDescription("IXVINOR_T", "X"))
        Assert.Equal(-1, GetUDFSize("IXVINOR_T", "X"))
        Assert.Equal(-1, GetFieldID("IXVINOR_T", "X"))
        ' Renaming a missing field and removing a missing table both still return 0. Only
        ' CreateIndex on a missing table reports a non-zero code.
        Assert.Equal(0, RenameUDF("IXVINOR_T", "X", "d"))
        Assert.Equal(0, RemoveUDT("NONE"))
        Assert.NotEqual(0, CreateIndex("IXVINOR_X", "K", "F"))
        Assert.False(IndexExists("IXVINOR_X", "K"))
        ' Tables other than IXVINOR and OPT1 ones are given with their "@".
        TestCompany.Exec("UPDATE CUFD SET TableID='@OTHER'", "UPDATE OUTB SET TableName='OTHER'")
        Assert.False(UDFExists("OTHER", "F"))
        Assert.True(UDFExists("@OTHER", "F"))
        ' The object lookups read SQL Server's sys.objects, which the company file has not.
        SBOcomp.UseTrusted = True
        Dim E = Record.Exception(Function() SQL_ObjectExist("V", Sql_Object_Type.Vue))
        ' ADO.ADOcnSBO is set back to Nothing before the assertion, so it is cleared even if the
        ' check fails.
        ADO.ADOcnSBO = Nothing
        Assert.Contains("sys.objects", E.Message)
    End Sub
End Class
