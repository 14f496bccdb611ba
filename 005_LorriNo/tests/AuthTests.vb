' Permissions, formatted searches and user queries.
Public Class AuthTests
    Inherits SBOTools

    ''' <summary>
    ''' Registers user table IXVINOR_T as number 3 in OUTB and sets the user to manager, whom the
    ''' USR3 rows below refer to.
    ''' </summary>
    Private Sub Company()
        TestCompany.Connect()
        TestCompany.Exec("INSERT INTO OUTB (TableName, Descr, TblNum) VALUES ('IXVINOR_T', 'T', 3)")
        SBOcomp.UserName = "manager"
    End Sub

    <Fact> Sub Auth_AddsAndChecksPermissions_AssignsASearch_AndRunsAUserQuery()
        Company()
        ' Creating a permission does not grant it, so HasAuth gives N until a USR3 row exists for
        ' the user.
        Assert.Equal(0, CheckAuth("P1", "Perm", SAPbobsCOM.BoUPTOptions.bou_FullReadNone, "P0", "60001"))
        Assert.Equal("N", HasAuth("P1"))
        ' USR3 value 1 on P1 reads back as boper_ReadOnly, and value 0 on IXVINOR_UDT3 reads back
        ' as "F" in HasAuthOnUDT.
        TestCompany.Exec("INSERT INTO USR3 VALUES ('manager', 'P1', 1), ('manager', 'IXVINOR_UDT3', 0)")
        Assert.Equal(SAPbobsCOM.BoPermission.boper_ReadOnly, GetAuth("P1"))
        ' With only a table name and a parent, CheckAuth stores permission IXVINOR_UDT3, built
        ' from the table number 3, named "Table IXVINOR_T".
        Assert.Equal(0, CheckAuth("IXVINOR_T", "P0"))
        Assert.Equal("Table IXVINOR_T|P0", GetSelect("SELECT Name || '|' || ParentID FROM OUPT WHERE PermId='IXVINOR_UDT3'"))
        Assert.Equal("F", HasAuthOnUDT("IXVINOR_T"))
        Assert.Equal(0, RemoveAuth("P1"))
        Assert.Equal("0", GetSelect("SELECT COUNT(*) FROM OUPT WHERE PermId='P1'"))
        ' For "@IXVINOR_T" the stored assignment carries form 11003, the value GetUserTableFormID
        ' returns below, with item 3 and column F.
        Assert.Equal(0, CheckFormatedSearch("Cat", "Q", "SELECT 1", "@IXVINOR_T", "F"))
        Assert.Equal("11003|3|F|Q", GetSelect("SELECT FormID || '|' || ItemID || '|' || ColID || '|' || QName FROM CSHS JOIN OUQR ON IntrnalKey=QueryId"))
        ' Menu captions "cat" and "q" are matched by ExecuteUserQuery("Cat", "Q"), so the look-up
        ' ignores case; the handler records only before-action events.
        Dim M = SBOapp.Menus.Item("53248").SubMenus, Got As New List(Of String)
        M.AddEx(New SAPbouiCOM.MenuCreationParams With {.UniqueID = "C1", .String = "cat"}).SubMenus.AddEx(New SAPbouiCOM.MenuCreationParams With {.UniqueID = "Q1", .String = "q"})
        AddHandler SBOapp.MenuEvent, Sub(ByRef e As SAPbouiCOM.MenuEvent, ByRef b As Boolean) If e.BeforeAction Then Got.Add(e.MenuUID)
        ExecuteUserQuery("Cat", "Q")
        ' A second call must activate Q1 again, not only the first time.
        ExecuteUserQuery("Cat", "Q")
        Assert.Equal({"Q1", "Q1"}, Got)
        Assert.Throws(Of Exception)(Sub() ExecuteUserQuery("Cat", "None"))
    End Sub

    <Fact> Sub Auth_RenamesOnlyWhenAsked_AndUnknownTablesHaveNoPermission()
        Company()
        CheckAuth("P1", "Perm", SAPbobsCOM.BoUPTOptions.bou_FullReadNone)
        ' Without the final flag, an existing permission keeps its name and CheckAuth still
        ' returns 0; passing True renames it.
        Assert.Equal(0, CheckAuth("P1", "New", SAPbobsCOM.BoUPTOptions.bou_FullReadNone))
        Assert.Equal("Perm", GetSelect("SELECT Name FROM OUPT"))
        Assert.Equal(0, CheckAuth("P1", "New", SAPbobsCOM.BoUPTOptions.bou_FullReadNone, , , True))
        Assert.Equal("New", GetSelect("SELECT Name FROM OUPT"))
        ' For an unknown table, CheckAuth returns -1 and HasAuthOnUDT gives N. Removing a
        ' permission that does not exist still returns 0.
        Assert.Equal(-1, CheckAuth("NONE", "P0"))
        Assert.Equal("N", HasAuthOnUDT("NONE"))
        Assert.Equal(0, RemoveAuth("NONE"))
    End Sub

    <Fact> Sub FormattedSearches_OverwriteOnlyWhenAsked_AndUnknownQueriesOrTablesFail()
        Company()
        Assert.Equal(0, UI.UserQueries.CheckFormatedSearch("Cat", "Q", "SELECT 1", "60001", "8"))
        ' Both entry points reach the same OUQR row; without the overwrite flag, the stored text
        ' stays "SELECT 1".
        Assert.Equal(0, CheckFormatedSearch("Cat", "Q", "SELECT 2", "60001", "8"))
        Assert.Equal("SELECT 1", GetSelect("SELECT QString FROM OUQR"))
        Assert.Equal(0, CheckFormatedSearch("Cat", "Q", "SELECT 2", "60001", "8", , , True))
        ' Overwriting replaces the query text without adding a second CSHS assignment, so the
        ' count stays 1.
        Assert.Equal("SELECT 2|1", GetSelect("SELECT QString || '|' || (SELECT COUNT(*) FROM CSHS) FROM OUQR"))
        Assert.Equal(0, UI.UserQueries.AssignFormatedSearch("Q", "60001", "9", "c"))
        Assert.Equal("Q", UI.UserQueries.GetAssignedFormatedSearchName("60001", "9", "c"))
        ' Assigning a query name that does not exist returns -1 instead of throwing.
        Assert.Equal(-1, UI.UserQueries.AssignFormatedSearch("None", "60001", "9"))
        Assert.Equal("11003", GetUserTableFormID("@IXVINOR_T"))
        ' Unknown user tables throw, both directly and through an "@" form ID in
        ' CheckFormatedSearch.
        Assert.Throws(Of Exception)(Function() GetUserTableFormID("NONE"))
        Assert.Throws(Of Exception)(Function() CheckFormatedSearch("Cat", "Q", "SELECT 2", "@NONE", "F"))
    End Sub
End Class
