' The temporary user field of DebugHelper.TestRefCount.
Public Class DebugHelperTests
    <Fact> Sub TestRefCount_CreatesThenRemovesItsField()
        TestCompany.Connect()
        ' Without an ORDR table the field cannot be created, and the message includes the argument
        ' given.
        Assert.Contains("Creation ZU test impossible (a)", Assert.ThrowsAny(Of Exception)(Sub() SBOTools.DebugHelper.TestRefCount("a")).Message)
        TestCompany.Exec("CREATE TABLE ORDR (DocEntry INTEGER)")
        SBOTools.DebugHelper.TestRefCount("b")
        Assert.False(SBOTools.UDFExists("ORDR", "OPT1_SBOT_TSTZU"))
        ' Both field tables are empty afterwards, so the union gives an empty string.
        Assert.Equal("", SBOTools.GetSelect("SELECT 1 FROM CUFD UNION SELECT 1 FROM UFD1"))
    End Sub
End Class
