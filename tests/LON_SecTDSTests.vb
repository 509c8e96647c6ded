Imports WELNONO.OM_LOANS
Imports Xunit

Public Class LON_SecTDSTests
    Inherits AcctScreenTest

    Protected Overrides Function Screen() As Object
        Return New OM_LON_SecTDS With {.ScrXmlSchema = "LON_SecTDS.xml", .ScrXmlCaption = "LON_SecTDS_Caption.xml"}
    End Function

    ''' <summary>The security of account 1, with the values given; "pk=n" sets HDU_PK_ID.</summary>
    Private Shared Function Tds(ByVal ParamArray vals() As String) As String()()
        ' Account 1 with security S1, property P1 and value 500000. The security-percent bounds
        ' are blank by default.
        Dim row = Values("BrID=001;PrdID=HL;AcctID=1;AssetCode=;SecAmtChk=N;SecPercentLBound=;SecPercentUBound=;SecId=S1;PropId=P1;RezVal=500000;pk=", vals)
        ' The pk pair is kept out of SAM_tERT. The extra Sam_sservicetaxtdsmaster table goes out
        ' with a blank AcctID, and N fills that field with the next number.
        Return {New String() {"SAM_tERT"}.Concat(row.Where(Function(x) x.Key <> "pk").Select(Function(x) x.Key & "=" & x.Value)).ToArray(),
                New String() {"Sam_sservicetaxtdsmaster", "AcctID="}, New String() {"TBLCONTROL", "OprBrID="},
                New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & row("pk")}, New String() {"TBLOMTASK", "TaskName="}}
    End Function

    Public Sub New()
        ' Seeds account 1 for each test, and xUnit builds a new instance per test.
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID) VALUES ('001', 'HL', '1')")
    End Sub

    ''' <summary>Account 1 with security details a checker approved.</summary>
    Private Sub Approved()
        Run("evOprtnTag=NC", Tds())
        ' U2 approves, so the approver differs from the maker that MakerApprovalAnswersFailure
        ' shows failing with P010.
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Tds())(1)))
    End Sub

    <Fact>
    Public Sub InitPageTakesBranchAndMenuFromEnvironment()
        Dim r = Screen().FnInitPage(Req("evBrId=042", Tds()))
        Assert.Equal("042", Field(r(1), "OprBrID"))
        ' MnuId comes back as M01 even though the test passes only evBrId.
        Assert.Equal("M01", Field(r(1), "MnuId"))
    End Sub

    <Fact>
    Public Sub NewGivesNextNumber()
        Dim r = Run("evOprtnTag=N", Tds())
        Assert.Equal("-1", r(0))
        ' N answers -1 with 1 as the next number. Trim strips surrounding spaces before comparing.
        Assert.Equal("1", Field(r(1), "Sam_sservicetaxtdsmaster").Trim())
    End Sub

    <Fact>
    Public Sub NewOfUnknownAccountIsRefusedWithV023()
        ' Account 9 is not seeded, so N answers V023.
        Assert.Equal("V023", Codes(Run("evOprtnTag=N", Tds("AcctID=9"))(1)))
    End Sub

    <Fact>
    Public Sub CreateIsQueuedAndApprovalWritesDetailsAndHistory()
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Tds())(1)))
        Run("evOprtnTag=A;evUsrId=U2", Tds())
        ' The stored value and exactly one LON_tSecTDS_H history row are checked after U2's
        ' approval.
        Assert.Equal("500000", Sql("SELECT RezVal FROM LON_tSecTDS WHERE AcctID = '1'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tSecTDS_H"))
    End Sub

    <Fact>
    Public Sub MakerApprovalAnswersFailure()
        Run("evOprtnTag=NC", Tds())
        ' An approval without evUsrId, by the maker, answers 0 with P010.
        Dim r = Run("evOprtnTag=A", Tds())
        Assert.Equal("0|P010", r(0) & "|" & Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ModifyShowsStoredDetails()
        Approved()
        ' SecId is sent blank, so the S1 in the answer comes from the stored details.
        Assert.Equal("S1", Field(Run("evOprtnTag=M", Tds("SecId="))(1), "SecId"))
    End Sub

    <Fact>
    Public Sub ModifyReadsDetailsOfScreensAccount()
        ' A second account, A2, is seeded and approved, and M for A2 reads back A2's stored SecId.
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID) VALUES ('001', 'HL', 'A2')")
        Run("evOprtnTag=NC", Tds("AcctID=A2"))
        Run("evOprtnTag=A;evUsrId=U2", Tds("AcctID=A2"))
        Assert.Equal("S1", Field(Run("evOprtnTag=M", Tds("AcctID=A2", "SecId="))(1), "SecId"))
    End Sub

    <Fact>
    Public Sub ChangeIsQueuedAndModifyThenShowsPendingCopy()
        Approved()
        Assert.Equal("P006", Codes(Run("evOprtnTag=MC", Tds("RezVal=550000"))(1)))
        ' After MC, M shows the pending 550000 instead of the stored 500000.
        Assert.Equal("550000", Field(Run("evOprtnTag=M", Tds("RezVal="))(1), "RezVal"))
    End Sub

    <Fact>
    Public Sub ChangeOfUnknownAccountIsRefusedWithV023()
        Dim r = Run("evOprtnTag=MC", Tds("AcctID=9"))
        ' A change for an account that is not seeded answers 0 with V023.
        Assert.Equal("0|V023", r(0) & "|" & Codes(r(1)))
    End Sub

    <Fact>
    Public Sub PendingEntryIsFetchedByItsKey()
        Run("evOprtnTag=NC", Tds("RezVal=42"))
        ' The single queued entry is fetched by key 1 with its value 42.
        Assert.Equal("42", Field(Run("evOprtnTag=U", Tds("pk=1"))(1), "RezVal"))
    End Sub

    <Fact>
    Public Sub ViewWhileChangePendingShowsStoredDetails()
        Approved()
        Run("evOprtnTag=MC", Tds("RezVal=550000"))
        Dim v = Run("evOprtnTag=V", Tds("RezVal="))
        ' V keeps showing the stored 500000 while a change waits, and flags it with
        ' evRecModifiedStatus Y.
        Assert.Equal("500000", Field(v(1), "RezVal"))
        Assert.Equal("Y", Field(v(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub HistoryShowsEarlierDetails()
        Approved()
        Run("evOprtnTag=MC", Tds("RezVal=550000"))
        Run("evOprtnTag=A;evUsrId=U2", Tds())
        ' After 550000 is approved, history key 1 still holds the earlier 500000.
        Assert.Equal("500000", Field(Run("evOprtnTag=H", Tds("RezVal=", "pk=1"))(1), "RezVal"))
    End Sub

    <Fact>
    Public Sub RejectMarksEntryRejected()
        Run("evOprtnTag=NC", Tds())
        ' Rejection by U2 answers P004 and leaves the queued entry at status R.
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Tds())(1)))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectWithNothingWaitingAnswersFailure()
        Dim r = Run("evOprtnTag=R;evUsrId=U2", Tds())
        ' With nothing waiting, R answers 0 with E001.
        Assert.Equal("0|E001", r(0) & "|" & Codes(r(1)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' Draft cycle: NF saves value 1, G reads it by key 1, GF changes it to 2 and GC queues it.
        ' After that, FRW_tDraft is empty.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Tds("RezVal=1"))(1)))
        Assert.Equal("1", Field(Run("evOprtnTag=G", Tds("RezVal=", "pk=1"))(1), "RezVal"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Tds("RezVal=2", "pk=1"))(1)))
        Assert.Equal("P006", Codes(Run("evOprtnTag=GC", Tds("RezVal=2", "pk=1"))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesDetails()
        Approved()
        ' Delete answers -1 and removes the stored details.
        Assert.Equal("-1", Run("evOprtnTag=D", Tds())(0))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tSecTDS"))
    End Sub

    <Fact>
    Public Sub SecurityAmountCheckEnablesTask()
        ' SecAmtChk Y on onchange answers TSK_ENB.
        Assert.Equal("TSK_ENB", Field(Screen().FnCallFrmUIEvent(Req("", Tds("SecAmtChk=Y")), "SecAmtChk", "onchange")(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItemsAreAccountsWithDetails()
        Approved()
        ' The list item for SecTDS carries the security id S1 as its description.
        Assert.Equal("S1", Field(Screen().FnRtnListItem("SecTDS", Req("", Tds())), "ItemDesc"))
    End Sub

    <Fact>
    Public Sub AutoNumberIsIssued()
        ' Each call builds a new screen instance, yet the second call for purpose TDS at branch
        ' 001 gives 2, so the counter lives outside the instance.
        Assert.Equal("1", CStr(Screen().FnSetAutoNum(Nothing, "TDS", "001")))
        Assert.Equal("2", CStr(Screen().FnSetAutoNum(Nothing, "TDS", "001")))
    End Sub
End Class
