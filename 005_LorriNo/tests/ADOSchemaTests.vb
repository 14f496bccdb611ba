' ADO schema look-ups. They read SQL Server's catalogs (sys.objects, three-part names
' db.INFORMATION_SCHEMA and db..table), which the SQLite company file has not: those calls stop at the query.
Public Class ADOSchemaTests
    <Fact> Sub VerifCnxAndGetRecordCount_CountTheRowsOfAQuery()
        TestCompany.Connect()
        SBOTools.SBOcomp.UseTrusted = True
        TestCompany.Exec("CREATE TABLE T (N INTEGER)", "INSERT INTO T VALUES (1)", "INSERT INTO T VALUES (2)")
        ' Clearing the shared connection makes VerifCnx open a new one; the second call must keep
        ' that same object.
        SBOTools.ADO.ADOcnSBO = Nothing
        SBOTools.ADO.VerifCnx()
        Dim cn = SBOTools.ADO.ADOcnSBO
        SBOTools.ADO.VerifCnx()
        Assert.Same(cn, SBOTools.ADO.ADOcnSBO)
        Dim rs = cn.Execute("SELECT N FROM T WHERE N > 0")
        ' With ADO's default server-side cursor, RecordCount reports -1. GetRecordCount must still
        ' count the 2 rows with N > 0.
        Assert.Equal(-1, rs.RecordCount)
        Assert.Equal(2, SBOTools.ADO.GetRecordCount(rs))
        ' A client-side cursor is the other path, and it must also give 2.
        cn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        Assert.Equal(2, SBOTools.ADO.GetRecordCount(cn.Execute("SELECT N FROM T")))
    End Sub

    <Fact> Sub CatalogLookups_StopAtSqlServersCatalogs()
        TestCompany.Connect()
        SBOTools.SBOcomp.UseTrusted = True
        SBOTools.ADO.ADOcnSBO = Nothing
        Dim db = SBOTools.SBOcomp.CompanyDB
        ' Each look-up is wrapped in an Action so ThrowsAny can run it and inspect the message.
        For Each f As Action In {Sub() SBOTools.ADO.ViewExists(db, "V"), Sub() SBOTools.ADO.ProcExists(db, "P"), Sub() SBOTools.ADO.FunctionExists(db, "F"), Sub() SBOTools.ADO.TableTypeExists(db, "T")}
            Assert.Contains("no such table: sys.objects", Assert.ThrowsAny(Of Exception)(f).Message)
        Next
        For Each f As Action In {Sub() SBOTools.ADO.TableExists(db, "T"), Sub() SBOTools.ADO.ColumnExists(db, "T", "N"), Sub() SBOTools.ADO.GetColumnInfos(db, "T", "N"), Sub() SBOTools.ADO.AddColumn(db, "T", "C", "INT")}
            Assert.Contains("syntax error", Assert.ThrowsAny(Of Exception)(f).Message)
        Next
    End Sub
End Class
