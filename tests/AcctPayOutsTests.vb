Imports WELNONO.OM_LOANS
Imports Xunit

Public Class AcctPayOutsTests
    Inherits LoanScreenTest

    Protected Overrides Function Screen() As Object
        ' Builds a fresh screen object for every call, so one test's screen state cannot leak into
        ' the next; the schema and caption files name the XML layout the request is read against.
        Return New OM_AcctPayOuts With {.ScrXmlSchema = "SAM_tAcctPayOuts.xml", .ScrXmlCaption = "SAM_tAcctPayOuts_Caption.xml"}
    End Function

    ''' <summary>
    ''' The screen's tables: the account, the payout being entered, and the grid with one payout of
    ''' status st to account A2 at pct percent. Names are the names the screen shows after a fetch.
    ''' </summary>
    Private Shared Function Pay(Optional ByVal pct As String = "100", Optional ByVal st As String = "NI", Optional ByVal id As String = "", Optional ByVal type As String = "T1",
                                Optional ByVal pk As String = "", Optional ByVal names As Boolean = True) As String()()
        ' The account table always carries the payout fields with the payout account A2 and the
        ' chosen type; the D-prefixed description fields are sent empty so that a fetch can fill
        ' them.
        Dim acct As New List(Of String) From {"SAM_tAcctPayOuts", "BrID=001", "PrdID=P1", "AcctID=A1", "PayOutID=", "IsOwnBank=Y", "Remove=N", "PayOutType=" & type, "DPayOutType=",
            "PayOutBrID=001", "PayOutPrdID=P1", "DPayOutPrdID=", "PayOutAcctID=A2", "CreditPercentage="}
        ' With names set, DBrID and DPrdID are appended last; Sample passes names:=False, so
        ' fetches are checked both with and without these columns.
        If names Then acct.AddRange({"DBrID=", "DPrdID="})
        ' The request has four tables. TBLCONTROL holds the grid XML with one payout row: PayOutID
        ' from id, CreditPercentage from pct and GrdRecStatus from st. TBLCONTROLDEF carries the
        ' key pk that the U, H and G fetches look up. Index 6 of TBLCONTROL is the grid XML, which
        ' one test edits in place.
        Return {acct.ToArray(),
                New String() {"TBLCONTROL", "OprBrID=001", "AcctName=Asha", "PayoutAcctName=", "AmtLdgr=", "GrdAcctPayOut_DelRows=",
                    "GrdAcctPayOut_GrdXml=<ROOT><ITEMDET PayOutID=""" & id & """ PayOutType=""T1"" PayOutBrID=""001"" PayOutPrdID=""P1"" PayOutAcctID=""A2"" CreditPercentage=""" & pct &
                    """ GrdRecStatus=""" & st & """ /></ROOT>"},
                New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk},
                New String() {"TBLOMTASK", "CTLID=", "ENABLE=", "VISIBLE=", "READONLY=", "ROWHIDE=", "CLEARCTL=", "FOCUSTOCTRL="}}
    End Function

    Protected Overrides Function Sample() As String()()
        Return Pay(names:=False)
    End Function

    Public Sub New()
        ' Two accounts in the same branch and product: A1 owns the payouts and A2 receives them,
        ' so the payout-account event has a name to return for A2.
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, MemLName) VALUES ('001', 'P1', 'A1', 'Asha'), ('001', 'P1', 'A2', 'Ravi')")
        Sql("INSERT INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('P1', 'Savings')")
        ' Two payout types for product P1 with ledgers C and D; the type T9 used in the grid check
        ' has no row, which is what makes it unknown.
        Sql("INSERT INTO SAM_tPayOutType VALUES ('T1', 'Own account', 'P1', 'C'), ('T2', 'Other bank', 'P1', 'D')")
    End Sub

    ''' <summary>Enters the payout and has another user approve it.</summary>
    Private Sub Approved()
        ' A create (NC) outside menu M02 answers P006 and leaves the payout waiting; the approval
        ' must come from another user (U2), because the maker's own approval gives V040.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Pay())(1)))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Pay())(1)))
    End Sub

    <Fact>
    Public Sub NewShowsTheAccountNames()
        Dim r = Run("evOprtnTag=N", Pay(names:=False))
        Assert.Equal("-1", r(0))
        Assert.Equal("Savings", Field(r(1), "DPrdID"))
        Assert.Equal("Asha", Field(r(1), "AcctName"))
    End Sub

    <Fact>
    Public Sub FetchWithNamesWorksWithoutPayoutsAndWhilePending()
        Assert.Equal("-1", Run("evOprtnTag=N", Pay())(0))
        Run("evOprtnTag=NC", Pay(names:=False))
        Dim m = Run("evOprtnTag=M", Pay())
        Assert.Equal("-1", m(0))
        Assert.Equal("Savings", Field(m(1), "DPrdID"))
    End Sub

    <Fact>
    Public Sub NewForUnknownAccountIsRefused()
        ' The request XML is built with an empty environment and then has its AcctID element
        ' swapped to ZZ, an account with no LON_tInstEnt row, before going straight to
        ' FnFetchFrmDB.
        Dim xml = Req("", Pay(names:=False)).Replace("<AcctID>A1</AcctID>", "<AcctID>ZZ</AcctID>")
        Dim r As String() = Screen().FnFetchFrmDB(xml)
        Assert.Equal("1", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CreateWaitsForApprovalThenIsApproved()
        Approved()
        Assert.Equal("Y", Sql("SELECT Approved FROM SAM_tAcctPayOuts"))
        ' The grid row went in with an empty PayOutID, and the stored row gets number 1.
        Assert.Equal("1", Sql("SELECT PayOutID FROM SAM_tAcctPayOuts"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM SAM_tAcctPayOuts_H"))
        ' Approval leaves no entry with status P in FRW_tUnAuth, so the queued request is closed
        ' and not left pending.
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth WHERE Status = 'P'"))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedAtOnce()
        ' On menu M02 the same create answers P020 and the row is approved at once, with no second
        ' user.
        Assert.Equal("P020", Codes(Run("evOprtnTag=NC;evMnuId=M02", Pay())(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM SAM_tAcctPayOuts"))
    End Sub

    <Fact>
    Public Sub CreateKeepsAngleBracketsOfThePayoutAccountAsText()
        Dim t = Pay()
        ' The payout account inside the grid XML is entity-escaped; after saving, the column holds
        ' the decoded text A<b>, so the entities are read as text and not as markup.
        t(1)(6) = t(1)(6).Replace("PayOutAcctID=""A2""", "PayOutAcctID=""A&lt;b&gt;""")
        Assert.Equal("P020", Codes(Run("evOprtnTag=NC;evMnuId=M02", t)(1)))
        Assert.Equal("A<b>", Sql("SELECT PayOutAcctID FROM SAM_tAcctPayOuts"))
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnPayout()
        Run("evOprtnTag=NC", Pay())
        Assert.Equal("V040", Codes(Run("evOprtnTag=A", Pay())(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM SAM_tAcctPayOuts"))
    End Sub

    <Fact>
    Public Sub ModifyShowsThePendingOrStoredPayouts()
        Run("evOprtnTag=NC", Pay(pct:="60"))
        ' A U fetch by key 1 shows the pending grid with 60 percent, the value queued and not yet
        ' approved.
        Dim u = Run("evOprtnTag=U", Pay(pk:="1"))
        Assert.Contains("CreditPercentage=""60""", Field(u(1), "GrdAcctPayOut_GrdXml"))
        ' While the create waits, an M fetch reports evRecModifiedStatus Y.
        Assert.Equal("Y", Field(Run("evOprtnTag=M", Pay(names:=False))(1), "evRecModifiedStatus"))
        Run("evOprtnTag=A;evUsrId=U2", Pay())
        Dim m = Run("evOprtnTag=M", Pay(names:=False))
        Assert.Equal("-1", m(0))
        ' Once approved, the fetched grid rows carry GrdRecStatus U, so an edit sent back from the
        ' screen is treated as a change of stored payouts.
        Assert.Contains("GrdRecStatus=""U""", Field(m(1), "GrdAcctPayOut_GrdXml"))
    End Sub

    <Fact>
    Public Sub ChangeIsQueuedAndApproved()
        Approved()
        ' A change sends the stored payout 1 with status U at 40 percent; P001 is returned and
        ' SendToEdit becomes Y while it waits.
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC", Pay(pct:="40", st:="U", id:="1"))(1)))
        Assert.Equal("Y", Sql("SELECT SendToEdit FROM SAM_tAcctPayOuts"))
        ' The approver sends the default 100 percent, yet 40 is stored, so approval applies the
        ' queued change and not the approver's own grid.
        Run("evOprtnTag=A;evUsrId=U2", Pay())
        Assert.Equal("40", Sql("SELECT CreditPercentage FROM SAM_tAcctPayOuts WHERE PayOutID = '1'"))
    End Sub

    <Fact>
    Public Sub ChangeLeavesStoredPayoutsUntilApprovedAndAfterReject()
        Approved()
        Run("evOprtnTag=MC", Pay(pct:="70", st:="U", id:="1"))
        ' While the change waits, the stored row still has 100 and SendToEdit Y.
        Assert.Equal("100|Y", Sql("SELECT CreditPercentage || '|' || SendToEdit FROM SAM_tAcctPayOuts"))
        ' Rejecting with the changed grid answers P004 and keeps the stored 100.
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Pay(pct:="70", st:="U", id:="1"))(1)))
        Assert.Equal("100", Sql("SELECT CreditPercentage FROM SAM_tAcctPayOuts"))
    End Sub

    <Fact>
    Public Sub ViewAndHistoryShowPayouts()
        Approved()
        Dim v = Run("evOprtnTag=V", Pay(names:=False))
        Assert.Equal("-1", v(0))
        Assert.Contains("PayOutAcctID=""A2""", Field(v(1), "GrdAcctPayOut_GrdXml"))
        ' H by key 1 reads the history row written at approval.
        Assert.Equal("A2", Field(Run("evOprtnTag=H", Pay(pk:="1", names:=False))(1), "PayOutAcctID"))
    End Sub

    <Fact>
    Public Sub ViewWithoutPayoutsGivesV023()
        Assert.Equal("V023", Codes(Run("evOprtnTag=V", Pay(names:=False))(1)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndSubmitted()
        ' Draft flow: NF saves a draft (P005), G fetches it by key, GF updates it (P005 again) and
        ' GC submits it (P006). Submitting leaves FRW_tDraft empty.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Pay(pct:="10"))(1)))
        Assert.Contains("CreditPercentage=""10""", Field(Run("evOprtnTag=G", Pay(pk:="1"))(1), "GrdAcctPayOut_GrdXml"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Pay(pct:="20", pk:="1"))(1)))
        Assert.Equal("P006", Codes(Run("evOprtnTag=GC", Pay(pct:="20", pk:="1"))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub RejectMarksPayoutsRejected()
        Run("evOprtnTag=NC", Pay())
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Pay())(1)))
        ' Rejecting a waiting create sets SendToEdit to R.
        Assert.Equal("R", Sql("SELECT SendToEdit FROM SAM_tAcctPayOuts"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesPayouts()
        Approved()
        Assert.Equal("P002", Codes(Run("evOprtnTag=D", Pay())(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM SAM_tAcctPayOuts"))
    End Sub

    <Fact>
    Public Sub DeleteWithoutPayoutsIsNotDone()
        Dim r = Run("evOprtnTag=D", Pay())
        ' With nothing stored, delete answers 0 and V023 instead of P002.
        Assert.Equal("0", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub GridCheckPassesOrRefusesAnUnknownPayoutType()
        ' The grid-check button answers -1 and returns beforeGridAdd in evOMSplValue. Changing
        ' only the type to T9, which has no SAM_tPayOutType row, turns the answer into 0 with
        ' V023.
        Dim ok As String() = Screen().FnCallFrmUIEvent(Req("", Pay()), "BTNGrdValdn", "onclick")
        Assert.Equal("-1", ok(0))
        Assert.Contains("beforeGridAdd", Field(ok(1), "evOMSplValue"))
        Dim bad As String() = Screen().FnCallFrmUIEvent(Req("", Pay(type:="T9")), "BTNGrdValdn", "onclick")
        Assert.Equal("0", bad(0))
        Assert.Equal("V023", Codes(bad(1)))
    End Sub

    <Fact>
    Public Sub PayoutAccountEventBringsItsName()
        Dim r As String() = Screen().FnCallFrmUIEvent(Req("", Pay()), "TXTPayOutAcctID", "onblur")
        Assert.Equal("Ravi", Field(r(1), "PayoutAcctName"))
        ' Blurring the payout account field returns the name stored for A2; with ZZ in its place
        ' the event gives V002.
        Dim bad As String() = Screen().FnCallFrmUIEvent(Req("", Pay()).Replace("<PayOutAcctID>A2</PayOutAcctID>", "<PayOutAcctID>ZZ</PayOutAcctID>"), "TXTPayOutAcctID", "onblur")
        Assert.Equal("V002", Codes(bad(1)))
    End Sub

    <Fact>
    Public Sub PayoutTypeEventSetsProductAndLedger()
        ' Changing the type to T1 copies ledger C from its SAM_tPayOutType row, resets
        ' CreditPercentage to 0, shows the type's description and sets the task ECSDisable.
        Dim r As String() = Screen().FnCallFrmUIEvent(Req("", Pay(type:="T1")), "TXTPayOutType", "onchange")
        Assert.Equal("C", Field(r(1), "AmtLdgr"))
        Assert.Equal("0", Field(r(1), "CreditPercentage"))
        Assert.Equal("Own account", Field(r(1), "DPayOutType"))
        Assert.Equal("ECSDisable", Field(r(1), "evTASKNAME"))
    End Sub
End Class
