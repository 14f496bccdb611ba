' Query to CSV file.
Public Class CsvTests
    <Fact> Sub ReqToCSVfile_WritesThenAppendsTheRows()
        Dim f = IO.Path.Combine(TestCompany.Connect(), "out.csv")
        TestCompany.Exec("CREATE TABLE T (Code TEXT, Qty INTEGER)", "INSERT INTO T VALUES ('A', 1)", "INSERT INTO T VALUES ('B', 2)")
        ' The last argument turns on the header row, and the file is written from the start.
        SBOTools.DI.ReqToCSVfile("SELECT Code, Qty FROM T ORDER BY Code", f, , "|", Text.Encoding.UTF8, True)
        ' The third argument True appends, with no header, so the one row B|2 follows the first
        ' output.
        SBOTools.DI.ReqToCSVfile("SELECT Code, Qty FROM T WHERE Qty > 1", f, True, "|", Text.Encoding.UTF8)
        Assert.Equal({"Code|Qty", "A|1", "B|2", "B|2"}, IO.File.ReadAllLines(f))
    End Sub
End Class
