Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Drives the sector type screen against each test's own SQLite database, always through new
''' OM_SectorType instances, so between calls only stored rows, queue entries and drafts carry
''' state. Run picks the screen entry point from the operation tag, Sector builds the request
''' tables, and Approved seeds rows through menu M02, which writes at once. Menu M01 instead queues
''' creates and changes in FRW_tUnAuth until a user other than the maker approves or rejects them.
''' Facts also cover parent-menu queueing, code reissue, drafts, history and the LowLevel task
''' toggle.
''' </summary>
Public Class SectorTypeTests
    Inherits ScreenTest

    ''' <summary>
    ''' ParentMnuId defaults to empty; CreateWithParentMenuQueuesParentAndChild passes M09 to see
    ''' queueing under both menus.
    ''' </summary>
    Private Shared Function Screen(Optional ByVal parentMnu As String = "") As OM_SectorType
        Return New OM_SectorType With {.ScrXmlSchema = "LON_tSectorType.xml", .ScrXmlCaption = "LON_tSectorType_Caption.xml", .ParentMnuId = parentMnu}
    End Function

    ''' <summary>
    ''' HDU_PK_ID carries the pending or draft key that U, H, G, GF and GC look up, and DHighLevel
    ''' goes empty so any name in it comes from the screen.
    ''' </summary>
    Private Shared Function Sector(ByVal code As String, Optional ByVal name As String = "Agriculture", Optional ByVal high As String = "", Optional ByVal pk As String = "") As String()()
        Return {New String() {"LON_tSectorType", "SectorCode=" & code, "SectorName=" & name, "HighLevel=" & high, "DHighLevel="},
                New String() {"TBLCONTROL", "OprBrID="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Private Shared Function Run(ByVal env As String, ByVal tables()() As String, Optional ByVal parentMnu As String = "") As String()
        ' Substring(11) drops the 11 characters of "evOprtnTag=". A request with no evOprtnTag
        ' makes First throw before anything is sent.
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req(env, tables)
        ' Only the single letters N, M, U, V, H and G are fetches; the length test keeps
        ' two-letter tags that happen to be substrings of "NMUVHG", such as "HG", on the save
        ' path. Every other tag, such as NC, MC, A, R, NF, GF or GC, goes to FnSetToDB.
        Return If("NMUVHG".Contains(tag) AndAlso tag.Length = 1, Screen(parentMnu).FnFetchFrmDB(xml), Screen(parentMnu).FnSetToDB(xml, "N"))
    End Function

    ''' <summary>Creates an approved sector through a menu that writes at once.</summary>
    Private Shared Sub Approved(ByVal code As String, Optional ByVal name As String = "Agriculture", Optional ByVal high As String = "")
        Assert.Equal("-1", Run("evOprtnTag=NC;evMnuId=M02", Sector(code, name, high))(0))
    End Sub

    <Fact>
    Public Sub InitPageTakesOperatingBranchFromEnvironment()
        ' OprBrID is filled from evBrId, 042 here.
        Dim r = Screen().FnInitPage(Req("evBrId=042", Sector("")))
        Assert.Equal("-1", r(0))
        Assert.Equal("042", Field(r(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewGivesNextCodeAndTopSectorAsHighLevel()
        Approved("1", "Agriculture")
        ' After code 1 exists, N offers 2 and suggests sector 1 as the high level, with its name
        ' in DHighLevel.
        Dim r = Run("evOprtnTag=N", Sector(""))
        Assert.Equal("2", Field(r(1), "SectorCode"))
        Assert.Equal("1", Field(r(1), "HighLevel"))
        Assert.Equal("Agriculture", Field(r(1), "DHighLevel"))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedAtOnce()
        ' On M02 the create is approved with P020, gets one history row, and leaves nothing in
        ' FRW_tUnAuth.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Sector("1"))
        Assert.Equal("-1", r(0))
        Assert.Equal("P020", Codes(r(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tSectorType WHERE SectorCode = '1'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tSectorType_H"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsQueuedPending()
        ' On M01 the row is stored unapproved, and a queue entry with status P is keyed by menu
        ' M01 and the code in ScrMVal.
        Dim r = Run("evOprtnTag=NC", Sector("1"))
        Assert.Equal("P006", Codes(r(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM LON_tSectorType WHERE SectorCode = '1'"))
        Assert.Equal("P", Sql("SELECT Status FROM FRW_tUnAuth WHERE MnuID = 'M01' AND ScrMVal = '1'"))
    End Sub

    <Fact>
    Public Sub CreateWithParentMenuQueuesParentAndChild()
        Run("evOprtnTag=NC", Sector("1"), "M09")
        ' With parent menu M09, one entry is queued under each menu. The subquery orders them, so
        ' group_concat reads "M01,M09".
        Assert.Equal("M01,M09", Sql("SELECT group_concat(MnuID, ',') FROM (SELECT MnuID FROM FRW_tUnAuth ORDER BY MnuID)"))
    End Sub

    <Fact>
    Public Sub CreateWhenShownCodeWasTakenSavesNextCodeWithP010()
        Approved("1")
        ' Code 1 is taken, so the row is saved as 2. P010 reports the change, its TEXT ends with
        ' the new code " 2", and P020 follows.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Sector("1", "Dairy"))
        Assert.Equal("P010,P020", Codes(r(1)))
        Assert.EndsWith(" 2", Field(r(1), "TEXT"))
        Assert.Equal("Dairy", Sql("SELECT SectorName FROM LON_tSectorType WHERE SectorCode = '2'"))
    End Sub

    <Fact>
    Public Sub CreateWithoutNameIsRefusedWithV017()
        ' An empty name gives status "0" with V017, and no row is kept.
        Dim r = Run("evOprtnTag=NC", Sector("1", ""))
        Assert.Equal("0", r(0))
        Assert.Equal("V017", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tSectorType"))
    End Sub

    <Fact>
    Public Sub PendingEntryIsFetchedAndApprovedByAnotherUser()
        Run("evOprtnTag=NC", Sector("1", "Dairy"))
        ' U shows the queued name and flags evRecModifiedStatus Y. Approval by U2 gives P003 and
        ' clears the queue.
        Dim u = Run("evOprtnTag=U", Sector("1", pk:="1"))
        Assert.Equal("Dairy", Field(u(1), "SectorName"))
        Assert.Equal("Y", Field(u(1), "evRecModifiedStatus"))
        Dim a = Run("evOprtnTag=A;evUsrId=U2", Sector("1", pk:="1"))
        Assert.Equal("P003", Codes(a(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tSectorType WHERE SectorCode = '1'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ApprovalOfASectorThatIsGoneIsNotReportedApproved()
        Run("evOprtnTag=NC", Sector("1"))
        ' The row under the pending entry is removed, so approval answers status "0" with E001
        ' instead of P003.
        Sql("DELETE FROM LON_tSectorType")
        Dim a = Run("evOprtnTag=A;evUsrId=U2", Sector("1", pk:="1"))
        Assert.Equal("0", a(0))
        Assert.Equal("E001", Codes(a(1)))
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnEntry()
        Run("evOprtnTag=NC", Sector("1"))
        ' Approval by the maker, U1, is refused with V040, and the row stays N.
        Dim a = Run("evOprtnTag=A", Sector("1", pk:="1"))
        Assert.Equal("V040", Codes(a(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM LON_tSectorType WHERE SectorCode = '1'"))
    End Sub

    <Fact>
    Public Sub RejectMarksRowAndEntryRejected()
        Run("evOprtnTag=NC", Sector("1"))
        ' R by U2 gives P004 and marks both the row's SendToEdit and the queue entry R. A later A
        ' on that rejected entry answers P008.
        Dim r = Run("evOprtnTag=R;evUsrId=U2", Sector("1"))
        Assert.Equal("P004", Codes(r(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tSectorType WHERE SectorCode = '1'"))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
        Assert.Equal("P008", Codes(Run("evOprtnTag=A;evUsrId=U2", Sector("1"))(1)))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesAtOnce()
        Approved("1")
        ' M on M02 returns the stored name even though the request's name is empty; MC writes at
        ' once with P001.
        Dim m = Run("evOprtnTag=M;evMnuId=M02", Sector("1", ""))
        Assert.Equal("Agriculture", Field(m(1), "SectorName"))
        Dim mc = Run("evOprtnTag=MC;evMnuId=M02", Sector("1", "Farming"))
        Assert.Equal("P001", Codes(mc(1)))
        Assert.Equal("Farming", Sql("SELECT SectorName FROM LON_tSectorType WHERE SectorCode = '1'"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsForApproval()
        Approved("1")
        ' On M01 the stored name stays Agriculture and SendToEdit becomes Y, while M shows the
        ' pending Farming. Only after U2 approves is Farming stored.
        Run("evOprtnTag=MC", Sector("1", "Farming"))
        Assert.Equal("Agriculture", Sql("SELECT SectorName FROM LON_tSectorType WHERE SectorCode = '1'"))
        Assert.Equal("Y", Sql("SELECT SendToEdit FROM LON_tSectorType WHERE SectorCode = '1'"))
        Dim m = Run("evOprtnTag=M", Sector("1", ""))
        Assert.Equal("Farming", Field(m(1), "SectorName"))
        Run("evOprtnTag=A;evUsrId=U2", Sector("1"))
        Assert.Equal("Farming", Sql("SELECT SectorName FROM LON_tSectorType WHERE SectorCode = '1'"))
    End Sub

    <Fact>
    Public Sub ModifyFromAnotherBranchOfPendingEntryGivesP009()
        Approved("1")
        Run("evOprtnTag=MC", Sector("1", "Farming"))
        ' The change is pending from branch 001, so M from branch 002 answers P009.
        Dim m = Run("evOprtnTag=M;evBrId=002", Sector("1", ""))
        Assert.Equal("P009", Codes(m(1)))
    End Sub

    <Fact>
    Public Sub ViewShowsHighLevelName()
        Approved("1", "Agriculture")
        Approved("2", "Dairy", "1")
        ' V resolves HighLevel 1 to its name. Nothing is pending, so evRecModifiedStatus is N.
        Dim v = Run("evOprtnTag=V", Sector("2", ""))
        Assert.Equal("-1", v(0))
        Assert.Equal("Agriculture", Field(v(1), "DHighLevel"))
        Assert.Equal("N", Field(v(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub ViewOfUnknownCodeIsRefusedWithV023()
        ' Code 9 was never created, so the view gives status "0" with V023.
        Dim v = Run("evOprtnTag=V", Sector("9", ""))
        Assert.Equal("0", v(0))
        Assert.Equal("V023", Codes(v(1)))
    End Sub

    <Fact>
    Public Sub HistoryShowsEarlierVersion()
        Approved("1", "Agriculture")
        Run("evOprtnTag=MC;evMnuId=M02", Sector("1", "Farming"))
        ' After a direct change, H with pk 1 returns the version from before it.
        Dim h = Run("evOprtnTag=H", Sector("1", "", pk:="1"))
        Assert.Equal("Agriculture", Field(h(1), "SectorName"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' NF saves draft 1 and G returns it with HDU_PK_ID 1. GF rewrites the saved ScrXml, and GC
        ' creates the row and removes the draft.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Sector("1", "Draft one"))(1)))
        Dim g = Run("evOprtnTag=G", Sector("", pk:="1"))
        Assert.Equal("Draft one", Field(g(1), "SectorName"))
        Assert.Equal("1", Field(g(1), "HDU_PK_ID"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Sector("1", "Draft two", pk:="1"))(1)))
        Assert.Contains("Draft two", Sql("SELECT ScrXml FROM FRW_tDraft WHERE PkID = 1"))
        Dim gc = Run("evOprtnTag=GC;evMnuId=M02", Sector("1", "Draft two", pk:="1"))
        Assert.Equal("-1", gc(0))
        Assert.Equal("Draft two", Sql("SELECT SectorName FROM LON_tSectorType WHERE SectorCode = '1'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub CreateFromMissingDraftRollsBackWithP027()
        ' No draft has key 7, so P027 is the last code and no sector row survives: the create is
        ' rolled back.
        Dim gc = Run("evOprtnTag=GC;evMnuId=M02", Sector("1", "Dairy", pk:="7"))
        Assert.Equal("P027", Codes(gc(1)).Split(","c).Last())
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tSectorType"))
    End Sub

    <Fact>
    Public Sub LowLevelEventTogglesHighLevelTask()
        ' LowLevel Y gives TSK_HighLevel_ENB and N gives TSK_HighLevel_DSB.
        Dim xml = Req("", {"LON_tSectorType", "SectorCode=1", "LowLevel=Y"})
        Assert.Equal("TSK_HighLevel_ENB", Field(Screen().FnCallFrmUIEvent(xml, "LowLevel", "onchange")(1), "evTASKNAME"))
        xml = Req("", {"LON_tSectorType", "SectorCode=1", "LowLevel=N"})
        Assert.Equal("TSK_HighLevel_DSB", Field(Screen().FnCallFrmUIEvent(xml, "LowLevel", "onchange")(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItemsAreApprovedSectors()
        Approved("1", "Agriculture")
        ' Sector 2 is only pending, so the list holds one item, code 1.
        Run("evOprtnTag=NC", Sector("2", "Pending"))
        Dim xml = Screen().FnRtnListItem("SectorType", Req("", Sector("")))
        Assert.Equal("1", Field(xml, "ItemCode"))
        Assert.Equal("Agriculture", Field(xml, "ItemDesc"))
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(xml, "<ItemCode>").Count)
    End Sub
End Class
