Imports TTDataAccess.FRW.TTDataAccess
Imports Xunit

''' <summary>The export of the claim screens that have one: each screen's test class gives its export of the request of Filter().</summary>
Public MustInherit Class ClaimExportTest
    Inherits ClaimScreenTest

    Protected MustOverride Function Export() As String()

    ''' <summary>The export has closed its connection (key: screen, user, time).</summary>
    Protected Shared Sub NoConnectionLeft()
        Assert.False(New DAComCon().FuncCloseConnection("LS01U12026-12-15 10:00:00"))
    End Sub

    <Fact>
    Public Sub ExportWritesFileAndMarksClaimsExported()
        SeedClaims()
        Dim r = Export()
        NoConnectionLeft()
        Assert.Equal("-1", r(0))
        Assert.Equal(3, File.ReadAllLines(r(1)).Length)
        Assert.Equal("2", Sql("SELECT COUNT(*) FROM LON_tClaimExport WHERE ExportedBy = 'U1' AND FileName = @f", "@f", r(1)))
        File.Delete(r(1))
    End Sub
End Class
