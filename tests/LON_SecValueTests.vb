Imports WELNONO.OM_LOANS
Imports Xunit

Public Class LON_SecValueTests
    Inherits AcctScreenTest

    Protected Overrides Function Screen() As Object
        Return New OM_LON_SecValue With {.ScrXmlSchema = "LON_SecValue.xml", .ScrXmlCaption = "LON_SecValue_Caption.xml"}
    End Function

    ''' <summary>A valuation that passes the screen's checks, with the values given ("Col=Value") in place of the defaults.</summary>
    Private Shared Function Sec(ByVal ParamArray vals() As String) As String()()
        ' The defaults include Lasupdate 1900-01-01 and Asondate 2026-12-01, as well as the
        ' latitude and longitude, which the coordinate check needs.
        Dim row = Values(("BrID=001;PrdID=HL;AcctID=A1;AssetCode=;SecAmtChk=N;Fileno=;SancAmt=;Acctstat=L;Accstatnpa=;DisbAmt=;FDisb=2026-01-05;Lasdisb=;" &
                "SecID=S1;PropID=P1;RezVal=500000;DMSEC=;DSSEC=;Bulk=;Lasupdate=1900-01-01;Linkaccts=;Latitude=12.9;Longitude=77.6;Satis=NO;CBOTypofProperty=Flat;" &
                "CBOTypeOfTrans=Purchase;TXTBuilderName=Acme;TXTProjectName=Park;TXTSpecify=;CBOCommercial=;CBOIndHouse=;CBOVacant=;Attach=deed.pdf;Property=Owned;" &
                "Marketval=600000;MarBui=400000;Asondate=2026-12-01;Updateon=2026-12-15"), vals)
        ' Unlike Pol and Tds, there is no pk key here: every pair goes into SAM_tERT and HDU_PK_ID
        ' stays blank. Tests that need key 1 rewrite the TBLCONTROLDEF table afterwards.
        Return {New String() {"SAM_tERT"}.Concat(row.Select(Function(x) x.Key & "=" & x.Value)).ToArray(),
                New String() {"TBLCONTROL", "OprBrID="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID="}, New String() {"TBLOMTASK", "TaskName="}}
    End Function

    Private Shared Sub Account(ByVal acct As String, Optional ByVal cus As String = "C1")
        ' @a and @c bind acct and cus. AlterAcctId is "F-" joined to the account id, so A1 gets
        ' F-A1, which N shows as Fileno. Every seeded account has branch 001, product HL, sanction
        ' 900000 and status L.
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, CusID, AlterAcctId, SanctionAmt, AccStatus, FirstDisbDt) VALUES ('001', 'HL', @a, @c, 'F-' || @a, '900000', 'L', '2026-01-05')",
            "@a", acct, "@c", cus)
    End Sub

    ''' <summary>Account A1 with a valuation a checker approved.</summary>
    Private Sub Approved()
        Account("A1")
        Run("evOprtnTag=NC", Sec())
        ' U2 approves the create made without evUsrId.
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Sec())(1)))
    End Sub

    <Fact>
    Public Sub InitPageTakesBranchFromEnvironment()
        Dim r = Screen().FnInitPage(Req("evBrId=042", Sec()))
        ' Both OprBrID and BrID take 042 from the environment.
        Assert.Equal("042", Field(r(1), "OprBrID"))
        Assert.Equal("042", Field(r(1), "BrID"))
    End Sub

    <Fact>
    Public Sub NewShowsAccountFiguresAndOtherLoansOfCustomer()
        Account("A1")
        ' A1 and A2 both belong to customer C1, so N for A1 lists A2 as a linked account.
        Account("A2")
        Dim r = Run("evOprtnTag=N", Sec())
        Assert.Equal("-1", r(0))
        Assert.Equal("F-A1", Field(r(1), "Fileno"))
        Assert.Equal("900000", Field(r(1), "SancAmt"))
        Assert.Equal("A2", Field(r(1), "Linkaccts"))
        ' Lasupdate is 1900-01-01 when no earlier valuation exists.
        Assert.Equal("1900-01-01", Field(r(1), "Lasupdate"))
    End Sub

    <Fact>
    Public Sub CreateIsQueuedAndApprovalWritesValuationAndHistory()
        Account("A1")
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Sec())(1)))
        Run("evOprtnTag=A;evUsrId=U2", Sec())
        ' The valuation and exactly one LON_tSecValue_H row are checked after approval.
        Assert.Equal("500000", Sql("SELECT RezVal FROM LON_tSecValue WHERE AcctID = 'A1'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tSecValue_H"))
    End Sub

    <Fact>
    Public Sub CreateWithoutCoordinatesIsRefused()
        Account("A1")
        ' A blank Latitude is refused with answer 1 and a message naming Latitude, and nothing is
        ' queued.
        Dim r = Run("evOprtnTag=NC", Sec("Latitude="))
        Assert.Equal("1", r(0))
        Assert.Contains("Latitude", Field(r(1), "TEXT"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub CreateWithAsOnDateBeforeLastValuationIsRefused()
        Approved()
        ' An as-on date of 2026-06-01 falls before the last update of 2026-12-01, so it is refused
        ' with a message naming Last updated. This run also passes evMnuId=M02.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Sec("Asondate=2026-06-01", "Lasupdate=2026-12-01"))
        Assert.Contains("Last updated", Field(r(1), "TEXT"))
    End Sub

    <Fact>
    Public Sub CreateForUnknownAccountIsRefusedWithV023()
        ' A9 is not seeded, so the create answers V023 and queues nothing.
        Dim r = Run("evOprtnTag=NC", Sec("AcctID=A9"))
        Assert.Equal("V023", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ModifyShowsStoredValuation()
        Approved()
        ' RezVal and SecID are sent blank, so 500000 and S1 come from the stored valuation.
        Dim m = Run("evOprtnTag=M", Sec("RezVal=", "SecID="))
        Assert.Equal("500000", Field(m(1), "RezVal"))
        Assert.Equal("S1", Field(m(1), "SecID"))
    End Sub

    <Fact>
    Public Sub ChangeIsQueuedAndModifyThenShowsPendingCopy()
        Approved()
        Assert.Equal("P006", Codes(Run("evOprtnTag=MC", Sec("RezVal=550000"))(1)))
        Assert.Equal("550000", Field(Run("evOprtnTag=M", Sec("RezVal="))(1), "RezVal"))
        ' The same fetch with evBrId=002 answers P009 instead of the pending copy.
        Assert.Equal("P009", Codes(Run("evOprtnTag=M;evBrId=002", Sec("RezVal="))(1)))
    End Sub

    <Fact>
    Public Sub PendingEntryIsFetchedByItsKey()
        Account("A1")
        Run("evOprtnTag=NC", Sec("RezVal=42"))
        ' Only the TBLCONTROLDEF table is replaced, with one holding HDU_PK_ID=1. The other tables
        ' pass through unchanged.
        Dim u = Run("evOprtnTag=U", Sec().Select(Function(t) If(t(0) = "TBLCONTROLDEF", New String() {t(0), "HDU_PK_ID=1"}, t)).ToArray())
        Assert.Equal("42", Field(u(1), "RezVal"))
    End Sub

    <Fact>
    Public Sub ViewWhileChangePendingShowsStoredValuation()
        Approved()
        Run("evOprtnTag=MC", Sec("RezVal=550000"))
        Dim v = Run("evOprtnTag=V", Sec("RezVal="))
        ' V shows the stored 500000 and sets evRecModifiedStatus to Y while a change waits.
        Assert.Equal("500000", Field(v(1), "RezVal"))
        Assert.Equal("Y", Field(v(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub ViewWithoutStoredValuationGivesV002()
        Account("A1")
        ' With the account seeded but no valuation stored, V answers V002.
        Assert.Equal("V002", Codes(Run("evOprtnTag=V", Sec())(1)))
    End Sub

    <Fact>
    Public Sub HistoryShowsEarlierValuation()
        Approved()
        Run("evOprtnTag=MC", Sec("RezVal=550000"))
        Run("evOprtnTag=A;evUsrId=U2", Sec())
        ' After 550000 is approved, history key 1 holds the earlier 500000.
        Dim h = Run("evOprtnTag=H", Sec("RezVal=").Select(Function(t) If(t(0) = "TBLCONTROLDEF", New String() {t(0), "HDU_PK_ID=1"}, t)).ToArray())
        Assert.Equal("500000", Field(h(1), "RezVal"))
    End Sub

    <Fact>
    Public Sub RejectMarksEntryRejected()
        Account("A1")
        Run("evOprtnTag=NC", Sec())
        ' The rejected entry stays in FRW_tUnAuth with status R.
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Sec())(1)))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectWithNothingPendingFails()
        Account("A1")
        ' With nothing pending, R answers 0 with E001.
        Dim r = Run("evOprtnTag=R;evUsrId=U2", Sec())
        Assert.Equal("0", r(0))
        Assert.Equal("E001", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        Account("A1")
        ' Same key-1 rewrite as in PendingEntryIsFetchedByItsKey, kept as a lambda because the
        ' three draft steps each need it.
        Dim pk1 = Function(t()() As String) t.Select(Function(x) If(x(0) = "TBLCONTROLDEF", New String() {x(0), "HDU_PK_ID=1"}, x)).ToArray()
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Sec("RezVal=1"))(1)))
        Assert.Equal("1", Field(Run("evOprtnTag=G", pk1(Sec("RezVal=")))(1), "RezVal"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", pk1(Sec("RezVal=2")))(1)))
        ' GC queues the draft as a create and leaves FRW_tDraft empty.
        Assert.Equal("P006", Codes(Run("evOprtnTag=GC", pk1(Sec("RezVal=2")))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesValuation()
        Approved()
        ' Delete answers -1 and removes the stored valuation.
        Assert.Equal("-1", Run("evOprtnTag=D", Sec())(0))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tSecValue"))
    End Sub

    <Fact>
    Public Sub SecurityAmountCheckTogglesTask()
        ' With SecAmtChk N and an upper bound of 9, the event answers TSK_DSB and resets
        ' SecPercentUBound to 0.
        Dim r = Screen().FnCallFrmUIEvent(Req("", Sec("SecAmtChk=N", "SecPercentUBound=9")), "SecAmtChk", "onchange")
        Assert.Equal("TSK_DSB", Field(r(1), "evTASKNAME"))
        Assert.Equal("0", Field(r(1), "SecPercentUBound"))
    End Sub

    <Fact>
    Public Sub ListItemsAreValuedAccounts()
        Approved()
        ' The list item code for SecValue is the valued account A1.
        Assert.Equal("A1", Field(Screen().FnRtnListItem("SecValue", Req("", Sec())), "ItemCode"))
    End Sub
End Class
