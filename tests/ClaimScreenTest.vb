Imports Xunit

''' <summary>
''' The jobs that the claim screens share: each screen's test class gives its screen object.
''' Claims in the database and the claim filter of a request.
''' </summary>
Public MustInherit Class ClaimScreenTest
    Inherits ScreenTest

    ''' <summary>
    ''' Typed Object so each derived test class can hand back its own screen type; the calls on it
    ''' below, such as FnFetchFrmDB, are then resolved late, at run time, so a screen that lacks one
    ''' of them fails only in the test that calls it.
    ''' </summary>
    Protected MustOverride Function Screen() As Object

    ''' <summary>Two claims of branch 001 in December 2026, one of branch 002.</summary>
    Protected Shared Sub SeedClaims()
        ' Only C1 and C2 belong to branch 001, so a fetch through Filter() expects two ClaimID
        ' elements, and C3 of branch 002 shows that the branch filter is applied.
        Sql("INSERT INTO LON_tClaim VALUES ('C1', '001', 'P1', 'A1', 'CLM', '2026-12-01', 'Asha', '1500'), ('C2', '001', 'P1', 'A2', 'CLM', '2026-12-10', 'Ravi', '700')," &
            " ('C3', '002', 'P1', 'A3', 'CLM', '2026-12-05', 'Meena', '900')")
    End Sub

    ''' <summary>Claim C1 exported earlier.</summary>
    Protected Shared Sub SeedExported()
        ' Feeds the checked-fetch refusal, the branch delete and the Exported flag of the claim
        ' buttons, all of which need a claim that is already in the export table.
        Sql("INSERT INTO LON_tClaimExport (ClaimID, BrID, FileName, ExportedBy, ExportedDt) VALUES ('C1', '001', 'old.csv', 'U9', '2026-12-14')")
    End Sub

    ''' <summary>A request filtering branch 001 from fromDate to 31/12/2026, the claim check on (Validate Y), for a new pay file.</summary>
    Protected Shared Function Filter(Optional ByVal env As String = "evOprtnTag=N", Optional ByVal fromDate As String = "01/12/2026", Optional ByVal payFileType As String = "New") As String
        ' Each array is one table: its name first, then Field=Value pairs. Later tests rewrite the
        ' built request by plain text replacement of <Txntype>CLM</Txntype> and
        ' <RPReason></RPReason>, so those two values must stay as they are here.
        Return Req(env & ";evLogTime=10:00", {"SAM_tClaim", "Brid=001", "Fromdate=" & fromDate, "Todate=31/12/2026", "Txntype=CLM", "TotNoPrint=", "PRDID=", "AcctID=", "Validate=Y",
                   "CBObank=HDFC", "PayDate=", "RPReason=", "payfile=", "PayFileType=" & payFileType, "refsquid=", "TTreferenceid="},
                   {"TBLCONTROL", "OprBrID=001", "Validate=Y", "AssetCode=", "tdBusDt="}, {"TBLCONTROLDEF", "HDU_PK_ID="})
    End Function

    <Fact>
    Public Sub InitPageTakesOperatingBranchFromEnvironment()
        ' The request has an empty Brid and OprBrID, so 042 in the answer can only have come from
        ' evBrId in the environment.
        Dim r As String() = Screen().FnInitPage(Req("evBrId=042", {"SAM_tClaim", "Brid="}, {"TBLCONTROL", "OprBrID="}))
        Assert.Equal("042", Field(r(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub FetchListsClaimsOfBranchAndPeriodAndClearsValidate()
        SeedClaims()
        ' The request carries Validate=Y, so the N read back shows that the fetch clears the check
        ' it was given.
        Dim r As String() = Screen().FnFetchFrmDB(Filter())
        Assert.Equal("-1", r(0))
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(r(2), "<ClaimID>").Count)
        Assert.Equal("N", Field(r(1), "Validate"))
    End Sub

    <Fact>
    Public Sub FetchOfPeriodEndingBeforeItStartsIsRefused()
        ' Moving the start past the fixed end of the period turns the range backwards; the screen
        ' answers status 1 with code V017.
        Dim r As String() = Screen().FnFetchFrmDB(Filter(fromDate:="01/01/2027"))
        Assert.Equal("1", r(0))
        Assert.Equal("V017", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CheckedFetchRefusesClaimsExportedAlready()
        SeedClaims()
        SeedExported()
        ' Validate=Y with C1 already in the export table makes the fetch refuse, and the message
        ' counts that one claim.
        Dim r As String() = Screen().FnFetchFrmDB(Filter())
        Assert.Equal("1", r(0))
        Assert.Contains("1 claim(s) of this period were exported already", Field(r(1), "TEXT"))
    End Sub

    <Fact>
    Public Sub DeleteUndoesTheBranchExports()
        SeedClaims()
        SeedExported()
        ' SeedExported left a single export row, so a count of 0 afterwards shows that the delete
        ' removed it.
        Dim r As String() = Screen().FnDeleteFrmDB(Filter("evOprtnTag=D"))
        Assert.Equal("-1", r(0))
        Assert.Equal("P004", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tClaimExport"))
    End Sub

    <Fact>
    Public Sub DeleteWithNothingExportedTellsV023()
        ' Nothing is seeded, so the export table is empty when the delete runs.
        Assert.Equal("V023", Codes(Screen().FnDeleteFrmDB(Filter("evOprtnTag=D"))(1)))
    End Sub

    <Fact>
    Public Sub ClaimButtonsListEveryClaimWithExportState()
        SeedClaims()
        SeedExported()
        ' Both button names must list the seeded claims and flag the exported one with Y.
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

    <Fact>
    Public Sub ClaimButtonTakesAReasonWithAngleBrackets()
        SeedClaims()
        ' The reason is sent escaped inside the request XML, and the answer must give back the
        ' decoded text A<b>, not the escaped form.
        Dim r As String() = Screen().FnCallFrmUIEvent(Filter().Replace("<RPReason></RPReason>", "<RPReason>A&lt;b&gt;</RPReason>"), "BTNClaimProcess", "ServerClick")
        Assert.Equal("-1", r(0))
        Assert.Equal("A<b>", Field(r(1), "RPReason"))
    End Sub

    <Fact>
    Public Sub ClaimButtonFiltersOnTransactionTypeWithAngleBrackets()
        ' The transaction type is stored with literal angle brackets. Only C4 has it, so finding
        ' C4 shows that the filter compares the decoded value.
        Sql("INSERT INTO LON_tClaim VALUES ('C4', '001', 'P1', 'A4', 'A<b>', '2026-12-02', 'Asha', '100')")
        Dim r As String() = Screen().FnCallFrmUIEvent(Filter().Replace("<Txntype>CLM</Txntype>", "<Txntype>A&lt;b&gt;</Txntype>"), "BTNClaimProcess", "ServerClick")
        Assert.Equal("-1", r(0))
        Assert.Equal("C4", Field(r(2), "ClaimID"))
    End Sub

    <Fact>
    Public Sub DeleteWhoseDataLayerFailsIsNotSwallowed()
        ' Dropping the table makes the data layer fail; the exception must reach the caller
        ' instead of being turned into a status answer.
        Sql("DROP TABLE LON_tClaimExport")
        Assert.ThrowsAny(Of Exception)(Function() Screen().FnDeleteFrmDB(Filter("evOprtnTag=D")))
    End Sub
End Class
