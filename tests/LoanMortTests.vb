Imports WELNONO.OM_LOANS
Imports Xunit

Public Class LoanMortTests
    Inherits AcctScreenTest

    Protected Overrides Function Screen() As Object
        Return New OM_LoanMort With {.ScrXmlSchema = "LON_LoanMort.xml", .ScrXmlCaption = "LON_LoanMort_Caption.xml"}
    End Function

    ''' <summary>
    ''' pk feeds HDU_PK_ID for the U, H and G fetches; by sets MortBy, the value these tests track.
    ''' </summary>
    Private Shared Function Mort(Optional ByVal acct As String = "A1", Optional ByVal by As String = "Owner", Optional ByVal pk As String = "") As String()()
        Return {New String() {"LON_tInstEnt", "BrID=001", "PrdID=HL", "AcctID=" & acct, "AssetCode=", "SecAmtChk=N"},
                New String() {"TBLCONTROL", "MortBy=" & by, "DODeedDt=", "DOCDt=", "DOMDt=", "EcumFrmDt=", "EcumToDt=", "FurEcumFrmDt=", "FurEcumToDt=",
                                "Pincode=", "DocType=", "SubReg=", "DocNum=D7", "District=North", "Taluka="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Private Shared Sub Account(ByVal acct As String)
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID) VALUES ('001', 'HL', @a)", "@a", acct)
    End Sub

    ''' <summary>An account whose mortgage details a checker approved.</summary>
    Private Sub Approved(Optional ByVal by As String = "Owner")
        ' Queued by the maker, then approved by U2, so the details and their history exist.
        Account("A1")
        Run("evOprtnTag=NC", Mort(by:=by))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Mort())(1)))
    End Sub

    <Fact>
    Public Sub InitPageTakesBranchAndMenuFromEnvironment()
        ' A blank account still fills OprBrID from evBrId and MnuId with the default menu.
        Dim r = Screen().FnInitPage(Req("evBrId=042", Mort("")))
        Assert.Equal("042", Field(r(1), "OprBrID"))
        Assert.Equal("M01", Field(r(1), "MnuId"))
    End Sub

    <Fact>
    Public Sub NewOfExistingAccountIsShown()
        Account("A1")
        Dim r = Run("evOprtnTag=N", Mort())
        Assert.Equal("-1", r(0))
        Assert.Equal("A1", Field(r(1), "AcctID"))
    End Sub

    <Fact>
    Public Sub NewOfUnknownAccountIsRefusedWithV023()
        Dim r = Run("evOprtnTag=N", Mort("A9"))
        ' This screen answers refusals with "1", not "0".
        Assert.Equal("1", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CreateIsQueuedAndApprovalWritesDetailsAndHistory()
        Account("A1")
        ' Even menu M02 queues here; the details are written only when U2 approves, which also
        ' stamps history with the checker and clears the queue.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC;evMnuId=M02", Mort())(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tLoanMort"))
        Run("evOprtnTag=A;evUsrId=U2;evMnuId=M02", Mort())
        Assert.Equal("Owner", Sql("SELECT MortBy FROM LON_tLoanMort WHERE AcctID = 'A1'"))
        Assert.Equal("U2", Sql("SELECT LstModBy FROM LON_tLoanMort_H"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub CreateForAccountWithPendingChangeIsRefusedWithV023()
        Account("A1")
        Run("evOprtnTag=NC", Mort())
        ' A second create while one is pending is refused, and the queue keeps a single entry.
        Dim r = Run("evOprtnTag=NC", Mort())
        Assert.Equal("V023", Codes(r(1)))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ChangeOfUnknownAccountIsRefusedWithV023()
        ' Nothing is queued for an account that does not exist.
        Dim r = Run("evOprtnTag=MC", Mort("A9"))
        Assert.Equal("1", r(0))
        Assert.Equal("V023", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnEntry()
        Account("A1")
        Run("evOprtnTag=NC", Mort())
        ' On this screen the maker's own approval answers P010 and writes nothing.
        Assert.Equal("P010", Codes(Run("evOprtnTag=A", Mort())(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tLoanMort"))
    End Sub

    <Fact>
    Public Sub ModifyShowsStoredDetailsAndChangeIsApproved()
        Approved()
        ' A blank MortBy shows that the answer's value is the stored one.
        Dim m = Run("evOprtnTag=M", Mort(by:=""))
        Assert.Equal("Owner", Field(m(1), "MortBy"))
        Assert.Equal("P006", Codes(Run("evOprtnTag=MC", Mort(by:="Bank"))(1)))
        Run("evOprtnTag=A;evUsrId=U2", Mort())
        Assert.Equal("Bank", Sql("SELECT MortBy FROM LON_tLoanMort"))
    End Sub

    <Fact>
    Public Sub PendingEntryIsFetchedByItsKey()
        Account("A1")
        Run("evOprtnTag=NC", Mort(by:="Trust"))
        ' The U fetch gives the queued value and flags it with evRecModifiedStatus Y.
        Dim u = Run("evOprtnTag=U", Mort(pk:="1"))
        Assert.Equal("Trust", Field(u(1), "MortBy"))
        Assert.Equal("Y", Field(u(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub ViewWhileChangePendingShowsStoredDetails()
        Approved()
        Run("evOprtnTag=MC", Mort(by:="Bank"))
        ' While a change is pending, V shows the stored value, not the queued one, but still flags
        ' the record as modified.
        Dim v = Run("evOprtnTag=V", Mort(by:=""))
        Assert.Equal("-1", v(0))
        Assert.Equal("Owner", Field(v(1), "MortBy"))
        Assert.Equal("Y", Field(v(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub ViewOfApprovedRecordShowsStoredDetails()
        Approved()
        Dim v = Run("evOprtnTag=V", Mort(by:=""))
        Assert.Equal("-1", v(0))
        Assert.Equal("Owner", Field(v(1), "MortBy"))
    End Sub

    <Fact>
    Public Sub HistoryShowsEarlierVersion()
        Approved()
        Run("evOprtnTag=MC", Mort(by:="Bank"))
        Run("evOprtnTag=A;evUsrId=U2", Mort())
        ' History with pk 1 gives the version replaced by the approved change.
        Assert.Equal("Owner", Field(Run("evOprtnTag=H", Mort(pk:="1"))(1), "MortBy"))
    End Sub

    <Fact>
    Public Sub RejectMarksEntryRejected()
        Account("A1")
        Run("evOprtnTag=NC", Mort())
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Mort())(1)))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        Account("A1")
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Mort(by:="Draft one"))(1)))
        Assert.Equal("Draft one", Field(Run("evOprtnTag=G", Mort(pk:="1"))(1), "MortBy"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Mort(by:="Draft two", pk:="1"))(1)))
        ' GC here queues rather than writes, removes the draft, and the queued XML carries the
        ' draft's last value.
        Assert.Equal("P006", Codes(Run("evOprtnTag=GC", Mort(by:="Draft two", pk:="1"))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
        Assert.Contains("Draft two", Sql("SELECT ScrXml FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesDetails()
        Approved()
        Assert.Equal("-1", Run("evOprtnTag=D", Mort())(0))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tLoanMort"))
    End Sub

    <Fact>
    Public Sub SecurityAmountCheckTogglesTask()
        ' Y enables the task; N disables it and resets SecPercentLBound from 5 to 0.
        Dim enb = Screen().FnCallFrmUIEvent(Req("", {"LON_tInstEnt", "SecAmtChk=Y", "SecPercentLBound=5"}), "SecAmtChk", "onchange")
        Assert.Equal("TSK_ENB", Field(enb(1), "evTASKNAME"))
        Dim off = Screen().FnCallFrmUIEvent(Req("", {"LON_tInstEnt", "SecAmtChk=N", "SecPercentLBound=5"}), "SecAmtChk", "onchange")
        Assert.Equal("TSK_DSB", Field(off(1), "evTASKNAME"))
        Assert.Equal("0", Field(off(1), "SecPercentLBound"))
    End Sub

    <Fact>
    Public Sub ListItemsAreAccountsWithMortgage()
        Approved()
        ' The list item pairs the account id as code with MortBy as description.
        Dim xml = Screen().FnRtnListItem("LoanMort", Req("", Mort()))
        Assert.Equal("A1", Field(xml, "ItemCode"))
        Assert.Equal("Owner", Field(xml, "ItemDesc"))
    End Sub
End Class
