Imports WELNONO.OM_Reports
Imports Xunit

Public Class ReportTests
    Inherits ScreenTest

    <Fact>
    Public Sub ViewReportWritesTheQueryRowsAsCsv()
        Sql("INSERT INTO LON_tReport VALUES ('R1', 'SELECT @BrID AS BrID, @Name AS Name')")
        ' "BrID=001" carries its value inline, while "Name" takes "A, B" from the values array,
        ' and the comma makes the CSV quote it.
        Dim f As String = New Report().ViewReport("", "R1", "U1", {"BrID=001", "Name"}, {"", "A, B"}, Nothing)
        Assert.Equal({"BrID,Name", "001,""A, B"""}, File.ReadAllLines(f))
        File.Delete(f)
    End Sub
End Class
