Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>The jobs of the post-dated cheque batch screens; each screen's class names its OM class and its batch's control fields.</summary>
Public MustInherit Class PDCBatchJobs
    Inherits ScreenTest

    ''' <summary>A new OM object of the screen, given the schema and caption files.</summary>
    Protected MustOverride Function Screen() As Object

    ''' <summary>The screen's own TBLCONTROL fields besides those of every batch.</summary>
    Protected Overridable ReadOnly Property ExtraCtl As String() = {}

    Private Function Batch(Optional ByVal grid As String = "", Optional ByVal pk As String = "", Optional ByVal toDt As String = "31/01/2027", Optional ByVal total As String = "10000") As String()()
        ' The batch covers cheques dated 01/01/2027 up to toDt, with the chosen cheques in
        ' DataGrid1 and bills posted to account CL/900. The screen's ExtraCtl fields follow the
        ' common fields, and the TBLOMTASK table goes empty.
        Return {New String() {"TBLCONTROL", "BrID=001", "FromChqDt=01/01/2027", "ToChqDt=" & toDt, "ProcessDt=15/12/2026", "Type=", "DataGrid1=" & grid, "BankName=",
                              "AssetCode=", "SecAmtChk=N", "SecPercentLBound=5", "SecPercentUBound=9"}.Concat(ExtraCtl).ToArray(),
                New String() {"BRS_tBillsReceivDet", "BRSPrdId=CL", "BRSAcctId=900", "TotalChequeAmount=" & total, "ToChequeNo=2"},
                New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}, New String() {"TBLOMTASK"}}
    End Function

    Private Function Run(ByVal env As String, ByVal tables()() As String) As String()
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req("evLogTime=10:00;" & env, tables)
        ' Contains matches any substring, so Length = 1 limits fetching to the single tags N, M,
        ' U, V, H and G. NC, MC, GC, NF, GF, A, R and D all go to FnSetToDB. That is why the
        ' delete test calls FnDeleteFrmDB itself.
        Return If("NMUVHG".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml), Screen().FnSetToDB(xml))
    End Function

    ''' <summary>Two open approved cheques of account 001/HL/77 due in January 2027, and one due later.</summary>
    Private Shared Sub Cheques()
        ' Each cheque is 5000, open and approved. 100001 and 100002 fall inside the batch's
        ' January range; 100003, dated 10/02/2027, is after its ToChqDt of 31/01/2027.
        For Each c In {"100001|10/01/2027", "100002|20/01/2027", "100003|10/02/2027"}
            Dim p() As String = c.Split("|"c)
            Sql("INSERT INTO SAM_tPDC (BrID, PrdID, AcctID, ChequeNo, ChequeDt, ChequeAmt, Status, Approved, SendToEdit) VALUES ('001', 'HL', '77', @c, @d, '5000', 'O', 'Y', 'N')", "@c", p(0), "@d", p(1))
        Next
    End Sub

    ''' <summary>The grid that the modify fetch gives for the batch.</summary>
    Private Function Grid() As String
        ' Takes the grid from the modify fetch, so tests present exactly the cheques that the
        ' screen offered.
        Return Field(Run("evOprtnTag=M", Batch())(1), "DataGrid1")
    End Function

    Private Shared Function StatusOf(ByVal chq As String) As String
        ' Two letters, Status then SendToEdit. A seeded cheque reads ON.
        Return Sql("SELECT Status || SendToEdit FROM SAM_tPDC WHERE ChequeNo = @c", "@c", chq)
    End Function

    <Fact>
    Public Sub InitPageTakesBusinessDateAndBranch()
        ' BrID comes from evBrId, and ProcessDt is the business date.
        Dim r = Screen().FnInitPage(Req("evBrId=042", Batch()))
        Assert.Equal("042", Field(r(1), "BrID"))
        Assert.Equal("15/12/2026", Field(r(1), "ProcessDt"))
    End Sub

    <Fact>
    Public Sub NewOfUnrecordedBatchIsOffered()
        ' With no batch recorded for these dates, the new fetch answers -1.
        Assert.Equal("-1", Run("evOprtnTag=N", Batch())(0))
    End Sub

    <Fact>
    Public Sub ModifyListsChequesDueWithNumbersAndTotal()
        Cheques()
        ' Only the two January cheques are listed, numbered up to BRDID 2. The total is 2 × 5000 =
        ' 10000, and the BRDID sequence of branch 001 ends at 2.
        Dim m = Run("evOprtnTag=M", Batch())
        Assert.Equal("-1", m(0))
        Assert.Contains("BRDID=""2""", Field(m(1), "DataGrid1"))
        Assert.DoesNotContain("100003", Field(m(1), "DataGrid1"))
        Assert.Equal("10000", Field(m(1), "TotalChequeAmount"))
        Assert.Equal("2", Sql("SELECT LastValue FROM FRW_tSequence WHERE Purpose = 'BRDID' AND BrID = '001'"))
    End Sub

    <Fact>
    Public Sub ModifyWithNoChequesDueGivesV017()
        ' With no cheques due, the fetch answers 1 with V017.
        Dim m = Run("evOprtnTag=M", Batch())
        Assert.Equal("1", m(0))
        Assert.Equal("V017", Codes(m(1)))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuRecordsApprovedBatch()
        ' On menu M02 the batch is recorded approved, with approver Auto and bill account 900. A
        ' later new fetch for the same batch then answers 1.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Batch())
        Assert.Equal("P020", Codes(r(1)))
        Assert.Equal("Y|Auto|900", Sql("SELECT Approved || '|' || LSTAPPRVDBY || '|' || BRSAcctId FROM SAM_tPDCBatch"))
        Assert.Equal("1", Run("evOprtnTag=N", Batch())(0))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuPresentsChosenChequesAndPostsBills()
        Cheques()
        ' Presenting the listed grid directly marks cheque 100001 PN and posts one bill per
        ' cheque, 2 in all, to account 900.
        Assert.Equal("P020", Codes(Run("evOprtnTag=NC;evMnuId=M02", Batch(Grid()))(1)))
        Assert.Equal("PN", StatusOf("100001"))
        Assert.Equal("2|900", Sql("SELECT COUNT(*) || '|' || MAX(BRSAcctId) FROM BRS_tBillsReceivDet"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsQueued()
        ' Without a menu the batch is stored unapproved and a pending entry is queued.
        Dim r = Run("evOprtnTag=NC", Batch())
        Assert.Equal("P006", Codes(r(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM SAM_tPDCBatch"))
        Assert.Equal("P", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub CreateWithoutLastChequeDateIsRefusedWithV017()
        ' A blank To cheque date is refused with V017, names the field in the reply, and saves no
        ' batch.
        Dim r = Run("evOprtnTag=NC", Batch(toDt:=""))
        Assert.Equal("V017", Codes(r(1)))
        Assert.Contains("To cheque date", r(1))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM SAM_tPDCBatch"))
    End Sub

    <Fact>
    Public Sub PresentationWaitsForApprovalThenPostsBills()
        Cheques()
        Dim g = Grid()
        ' Without a menu, presentation answers P001. Each cheque stays open with SendToEdit Y
        ' until approval.
        Dim mc = Run("evOprtnTag=MC", Batch(g))
        Assert.Equal("P001", Codes(mc(1)))
        Assert.Equal("OY", StatusOf("100001"))
        ' The pending key is read from the queue, since its value is not fixed in advance.
        Dim u = Run("evOprtnTag=U", Batch(pk:=Sql("SELECT MAX(PkID) FROM FRW_tUnAuth")))
        Assert.Contains("100002", Field(u(1), "DataGrid1"))
        ' U2's approval presents the chosen cheques (PN) and leaves 100003 untouched (ON). It
        ' posts two bills with the batch's start date and clears the queue.
        Dim a = Run("evOprtnTag=A;evUsrId=U2", Batch(g))
        Assert.Equal("P003", Codes(a(1)))
        Assert.Equal("PN", StatusOf("100001"))
        Assert.Equal("ON", StatusOf("100003"))
        Assert.Equal("2|900|01/01/2027", Sql("SELECT COUNT(*) || '|' || MAX(BRSAcctId) || '|' || MAX(FromChqDt) FROM BRS_tBillsReceivDet"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub SecondPresentationRevisesTheWaitingEntry()
        Cheques()
        Dim g = Grid()
        Run("evOprtnTag=MC", Batch(g))
        ' Presenting the same grid twice keeps a single pending entry.
        Run("evOprtnTag=MC", Batch(g))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM FRW_tUnAuth WHERE Status = 'P'"))
    End Sub

    <Fact>
    Public Sub ChequeChosenTwiceIsRefused()
        Cheques()
        ' Inserts a second row for cheque 100001 ahead of row 2. The refusal names the cheque,
        ' leaves it ON and queues nothing.
        Dim g = Grid().Replace("<ITEMDET BRDID=""2""", "<ITEMDET BRDID=""1"" BRID_BRS_tInstrAcctLink=""001"" BrID=""001"" PrdID=""HL"" AcctID=""77"" ChequeNo=""100001"" Chequesubmission=""Yes"" /><ITEMDET BRDID=""2""")
        Dim r = Run("evOprtnTag=MC", Batch(g))
        Assert.Equal("0", r(0))
        Assert.Contains("100001", Field(r(1), "TEXT"))
        Assert.Equal("ON", StatusOf("100001"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectMarksWaitingChequesRejected()
        Cheques()
        Dim g = Grid()
        Run("evOprtnTag=MC", Batch(g))
        ' U2's rejection leaves the waiting cheques open but marks them R.
        Dim r = Run("evOprtnTag=R;evUsrId=U2", Batch(g))
        Assert.Equal("P004", Codes(r(1)))
        Assert.Equal("OR", StatusOf("100002"))
    End Sub

    <Fact>
    Public Sub RejectWithNothingWaitingIsNotReportedAsDone()
        ' With nothing waiting, a reject answers 0.
        Assert.Equal("0", Run("evOprtnTag=R;evUsrId=U2", Batch())(0))
    End Sub

    <Fact>
    Public Sub ViewListsPostedBillsAndHistoryThePresentedCheque()
        Cheques()
        Dim g = Grid()
        Run("evOprtnTag=MC", Batch(g))
        Run("evOprtnTag=A;evUsrId=U2", Batch(g))
        ' After approval the view lists the posted bills with the total of 10000. The history
        ' entry with key 1 shows status P.
        Dim v = Run("evOprtnTag=V", Batch())
        Assert.Equal("-1", v(0))
        Assert.Contains("100002", Field(v(1), "DataGrid1"))
        Assert.Equal("10000", Field(v(1), "TotalChequeAmount"))
        Dim h = Run("evOprtnTag=H", Batch(pk:="1"))
        Assert.Equal("P", Field(h(1), "Status"))
    End Sub

    <Fact>
    Public Sub ViewOfUnpostedBatchGivesP019()
        ' A batch with no posted bills answers 1 with P019.
        Dim v = Run("evOprtnTag=V", Batch())
        Assert.Equal("1", v(0))
        Assert.Equal("P019", Codes(v(1)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' NF saves a draft and G with key 1 reads it back. GF updates it to a total of 7000, and
        ' GC on M02 creates the batch from it. The batch keeps 7000 and the draft table is
        ' emptied.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Batch())(1)))
        Assert.Equal("31/01/2027", Field(Run("evOprtnTag=G", Batch(pk:="1"))(1), "ToChqDt"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Batch(pk:="1", total:="7000"))(1)))
        Assert.Equal("-1", Run("evOprtnTag=GC;evMnuId=M02", Batch(pk:="1", total:="7000"))(0))
        Assert.Equal("7000", Sql("SELECT TotalChequeAmount FROM SAM_tPDCBatch"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesBatchAndItsBills()
        Cheques()
        Dim g = Grid()
        Run("evOprtnTag=MC", Batch(g))
        Run("evOprtnTag=A;evUsrId=U2", Batch(g))
        ' Deleting the approved batch answers P004, removes the batch and its bills, and returns
        ' cheque 100001 to ON.
        Dim d = Screen().FnDeleteFrmDB(Req("evLogTime=10:00;evOprtnTag=D", Batch()))
        Assert.Equal("P004", Codes(d(1)))
        Assert.Equal("0|0", Sql("SELECT (SELECT COUNT(*) FROM SAM_tPDCBatch) || '|' || (SELECT COUNT(*) FROM BRS_tBillsReceivDet)"))
        Assert.Equal("ON", StatusOf("100001"))
    End Sub

    <Fact>
    Public Sub SecurityCheckOffDisablesTask()
        ' The request sends SecAmtChk N with a lower bound of 5. The event disables the task and
        ' sets the bound to 0.
        Dim r = Screen().FnCallFrmUIEvent(Req("", Batch()), "SecAmtChk", "onchange")
        Assert.Equal("TSK_DSB", Field(r(1), "evTASKNAME"))
        Assert.Equal("0", Field(r(1), "SecPercentLBound"))
    End Sub

    <Fact>
    Public Sub ListItemsAreAccountsWithApprovedCheques()
        Cheques()
        ' Each list item's code joins the branch, product and account of an account with approved
        ' cheques, separated by |.
        Assert.Equal("001|HL|77", Field(Screen().FnRtnListItem("PDCAcct", Req("", Batch())), "ItemCode"))
    End Sub
End Class

Public Class PDCBatchTests
    Inherits PDCBatchJobs

    Protected Overrides Function Screen() As Object
        ' PDCBatchTests runs the PDCBatchJobs jobs on OM_PDCBatch with no extra control fields,
        ' since it leaves ExtraCtl empty.
        Return New OM_PDCBatch With {.ScrXmlSchema = "SAM_tPDCBatch.xml", .ScrXmlCaption = "SAM_tPDC_Caption.xml"}
    End Function
End Class
