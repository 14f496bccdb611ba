' SQLDecode turns IF(condition, 'a', 'b') into a CASE expression.
Public Class SQLDecodeTests
    <Fact> Sub SQLDecode_GivesCaseExpressionsTheDatabaseRuns()
        TestCompany.Connect("L19")
        ' The quotes around the condition are dropped, and each three-argument IF becomes a
        ' parenthesized CASE WHEN.
        Assert.Equal("SELECT (CASE WHEN Z_VraiPV THEN 'intro' ELSE 'pas intro' END) FROM T", SBOTools.SQLDecode("SELECT IF(""Z_VraiPV"", 'intro', 'pas intro') FROM T"))
        Assert.Equal("(CASE WHEN a=1 THEN 'x' ELSE 'y' END)", SBOTools.SQLDecode("IF(a=1,'x','y')"))
        Assert.Equal("SELECT 1", SBOTools.SQLDecode("SELECT 1"))
        ' A doubled quote inside a literal survives the rewrite, so the query runs and returns
        ' it's.
        Assert.Equal("it's", SBOTools.GetSelect(SBOTools.SQLDecode("SELECT IF(2>1, 'it''s', 'no')")))
    End Sub
End Class
