' Bulk insert into a user table. Its flush is a T-SQL batch (DECLARE @NextCode ...), or on
' HANA a LOCK TABLE: the SQLite company file stops both, so the tests go up to that batch.
Public Class InsertManagerTests
    ''' <summary>
    ''' Nothing reaches the table here. Each of the three flush paths sends the T-SQL batch and
    ''' fails with Declare in its message, and the row is pushed again before each attempt.
    ''' </summary>
    <Fact> Sub Flush_SendsTheBatchThroughDIOrADO()
        TestCompany.Connect()
        SBOTools.SBOcomp.UseTrusted = True
        SBOTools.ADO.ADOcnSBO = Nothing
        TestCompany.Exec("CREATE TABLE ""@L32"" (Code TEXT, Name TEXT, U_Qty INTEGER)")
        Dim m As New SBOTools.DI.UserTables.InsertManager("[@L32]")
        For Each flush As Action In {Sub() m.Flush(), Sub() m.Flush(True), Sub() m.Flush(SBOTools.GetADOcnx)}
            m.Push("""U_Qty""", "5")
            Assert.Contains("Declare", Assert.ThrowsAny(Of Exception)(flush).Message)
        Next
        ' IsB1HVersion is shared state, so it is reset in Finally even when the assertion fails.
        SBOTools.IsB1HVersion = True
        Try
            m.Push("""U_Qty""", "5")
            Assert.Contains("LOCK", Assert.ThrowsAny(Of Exception)(Sub() m.Flush()).Message)
        Finally
            SBOTools.IsB1HVersion = False
        End Try
        Assert.Equal("0", SBOTools.GetSelect("SELECT COUNT(*) FROM ""@L32"""))
    End Sub

    <Fact> Sub Batch_NumbersEachPushedRowWithTheReplacedValues()
        TestCompany.Connect()
        Dim m As New SBOTools.DI.UserTables.InsertManager("@L32")
        m.Push("""U_Qty""", "'#'") : m.Push("""U_Qty"", ""U_Ref""", "'#', 'R'")
        m.ReplaceInValues("#", "7")
        ' FlushToReqSql is non-public, so the batch text is read through reflection.
        Dim batch = Function() CStr(m.GetType.GetMethod("FlushToReqSql", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(m, Nothing))
        Dim s = batch()
        ' Code and Name both take @NextCode, which is then incremented, and # has been replaced in
        ' every pushed value.
        Assert.Contains("Insert into ""@L32"" (""Code"", ""Name"", ""U_Qty"")Values (@NextCode, @NextCode, '7')" & vbCrLf & "SELECT @NextCode = @NextCode + 1", s)
        Assert.Contains("(""Code"", ""Name"", ""U_Qty"", ""U_Ref"")Values (@NextCode, @NextCode, '7', 'R')", s)
        ' Building the batch consumes the queued rows, so a second call has no insert; Clear
        ' empties the queue in the same way.
        Assert.DoesNotContain("Insert", batch())
        m.Push("""U_Qty""", "1") : m.Clear()
        Assert.DoesNotContain("Insert", batch())
    End Sub
End Class
