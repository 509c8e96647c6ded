Imports TTDataAccess.FRW.TTDataAccess
Imports Xunit

''' <summary>
''' The jobs of the claim screens, which share them: each screen's test class gives its screen
''' object and its export. Claims in the database and the claim filter of a request.
''' </summary>
Public MustInherit Class ClaimScreenTest
    Inherits ScreenTest

    Protected MustOverride Function Screen() As Object

    ''' <summary>The screen's export of the request of Filter().</summary>
    Protected MustOverride Function Export() As String()

    ''' <summary>Two claims of branch 001 in December 2026, one of branch 002.</summary>
    Protected Shared Sub SeedClaims()
        Sql("INSERT INTO LON_tClaim VALUES ('C1', '001', 'P1', 'A1', 'CLM', '2026-12-01', 'Asha', '1500'), ('C2', '001', 'P1', 'A2', 'CLM', '2026-12-10', 'Ravi', '700')," &
            " ('C3', '002', 'P1', 'A3', 'CLM', '2026-12-05', 'Meena', '900')")
    End Sub

    ''' <summary>A request filtering branch 001 from fromDate to 31/12/2026, the claim check on (Validate Y).</summary>
    Protected Shared Function Filter(Optional ByVal env As String = "evOprtnTag=N", Optional ByVal fromDate As String = "01/12/2026") As String
        Return Req(env & ";evLogTime=10:00", {"SAM_tClaim", "Brid=001", "Fromdate=" & fromDate, "Todate=31/12/2026", "Txntype=CLM", "TotNoPrint=", "PRDID=", "AcctID=", "Validate=Y"},
                   {"TBLCONTROL", "OprBrID=001", "Validate=Y", "AssetCode="}, {"TBLCONTROLDEF", "HDU_PK_ID="})
    End Function

    ''' <summary>The export, then closing the connection that it leaves open under its key (screen, user, time).</summary>
    Private Function ExportClosed() As String()
        Dim r = Export()
        Call New DAComCon().FuncCloseConnection("LS01U12026-12-15 10:00:00")
        Return r
    End Function

    <Fact>
    Public Sub InitPageTakesOperatingBranchFromEnvironment()
        Dim r As String() = Screen().FnInitPage(Req("evBrId=042", {"SAM_tClaim", "Brid="}, {"TBLCONTROL", "OprBrID="}))
        Assert.Equal("042", Field(r(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub FetchListsClaimsOfBranchAndPeriodAndClearsValidate()
        SeedClaims()
        Dim r As String() = Screen().FnFetchFrmDB(Filter())
        Assert.Equal("-1", r(0))
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(r(2), "<ClaimID>").Count)
        Assert.Equal("N", Field(r(1), "Validate"))
    End Sub

    <Fact>
    Public Sub FetchOfPeriodEndingBeforeItStartsIsRefused()
        Dim r As String() = Screen().FnFetchFrmDB(Filter(fromDate:="01/01/2027"))
        Assert.Equal("1", r(0))
        Assert.Equal("V017", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ExportWritesFileAndCheckedFetchThenRefusesExportedClaims()
        SeedClaims()
        Dim r = ExportClosed()
        Assert.Equal("-1", r(0))
        Assert.Equal(3, File.ReadAllLines(r(1)).Length)
        Assert.Equal("2", Sql("SELECT COUNT(*) FROM LON_tClaimExport WHERE ExportedBy = 'U1'"))
        Dim f As String() = Screen().FnFetchFrmDB(Filter())
        Assert.Equal("1", f(0))
        Assert.Contains("exported already", Field(f(1), "TEXT"))
        File.Delete(r(1))
    End Sub

    <Fact>
    Public Sub DeleteUndoesTheBranchExports()
        SeedClaims()
        File.Delete(ExportClosed()(1))
        Dim r As String() = Screen().FnDeleteFrmDB(Filter("evOprtnTag=D"))
        Assert.Equal("-1", r(0))
        Assert.Equal("P004", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tClaimExport"))
    End Sub

    <Fact>
    Public Sub ClaimButtonsListEveryClaimWithExportState()
        SeedClaims()
        File.Delete(ExportClosed()(1))
        For Each button In {"BTNClaimProcess", "BTNClaimProcess_new"}
            Dim r As String() = Screen().FnCallFrmUIEvent(Filter(), button, "ServerClick")
            Assert.Equal("-1", r(0))
            Assert.Equal("Y", Field(r(2), "Exported"))
        Next
    End Sub

    <Fact>
    Public Sub ListItemsAreTheClaimTransactionTypes()
        SeedClaims()
        Assert.Equal("CLM", Field(Screen().FnRtnListItem("ClaimTxnType", Filter()), "ItemCode"))
    End Sub
End Class
