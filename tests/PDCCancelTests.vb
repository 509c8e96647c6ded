Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>The jobs of the post-dated cheque cancel screens; each screen's class names its OM class.</summary>
Public MustInherit Class PDCCancelJobs
    Inherits ScreenTest

    ''' <summary>A new OM object of the screen, given the schema and caption files.</summary>
    Protected MustOverride Function Screen() As Object

    ''' <summary>
    ''' Each inner array starts with a table name and is followed by Field=value pairs, so index 7
    ''' of the first array is DAcctID. The grid goes into TBLCONTROL.Details_GrdXml, and pk goes
    ''' into TBLCONTROLDEF.HDU_PK_ID, which the U, H and G fetches use to pick a saved entry.
    ''' </summary>
    Private Shared Function Cancel(Optional ByVal grid As String = "", Optional ByVal pk As String = "", Optional ByVal acct As String = "77") As String()()
        Return {New String() {"SAM_tPDC", "ChqTransDt=20/12/2026", "BrID=001", "DBrID=", "PrdID=HL", "DPrdID=", "AcctID=" & acct, "DAcctID=", "ChequeDt=", "AssetCode=", "SecAmtChk=Y"},
                New String() {"TBLCONTROL", "Details_GrdXml=" & grid}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}, New String() {"TBLOMTASK"}}
    End Function

    ''' <summary>
    ''' In this grid the given cheque is flagged for cancel and 100002 always rides along with
    ''' CancelFlg N, so only the flagged cheque should change.
    ''' </summary>
    Private Shared Function Choose(ByVal chq As String) As String
        Return "<NewDataSet><ITEMDET ChequeNo=""" & chq & """ CancelFlg=""Y"" /><ITEMDET ChequeNo=""100002"" CancelFlg=""N"" /></NewDataSet>"
    End Function

    Private Function Run(ByVal env As String, ByVal tables()() As String) As String()
        ' Substring(11) skips the 11 characters of "evOprtnTag=". An env without that key makes
        ' First throw InvalidOperationException.
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req("evLogTime=10:00;evScrId=M01;" & env, tables)
        ' The single-letter tags N, M, U, V, H and G are fetches, and every other tag (NC, MC, A,
        ' R, NF, GF) goes to FnSetToDB. The length check is needed because Contains alone would
        ' accept two-letter runs such as "MU". A new screen is made for each call, so state passes
        ' between steps only through the database.
        Return If("NMUVHG".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml), Screen().FnSetToDB(xml))
    End Function

    ''' <summary>Two open approved cheques of account 001/HL/77.</summary>
    Private Shared Sub Cheques()
        ' Both cheques start with Status O and SendToEdit N, so StatusOf reads "ON" until a change
        ' is queued.
        For Each chq In {"100001", "100002"}
            Sql("INSERT INTO SAM_tPDC (BrID, PrdID, AcctID, ChequeNo, ChequeDt, ChequeAmt, Status, Approved, SendToEdit) VALUES ('001', 'HL', '77', @c, '15/01/2027', '5000', 'O', 'Y', 'N')", "@c", chq)
        Next
    End Sub

    Private Shared Function StatusOf(ByVal chq As String) As String
        ' Joins Status and SendToEdit. For example, "OY" is an open cheque with a change waiting,
        ' and "CN" is a cheque once it is cancelled.
        Return Sql("SELECT Status || SendToEdit FROM SAM_tPDC WHERE ChequeNo = @c", "@c", chq)
    End Function

    <Fact>
    Public Sub InitPageTakesBranchAndBusinessDate()
        Dim r = Screen().FnInitPage(Req("evBrId=042", Cancel()))
        Assert.Equal("042", Field(r(1), "BrID"))
        ' The request carries no evBusnsDt, yet ChqTransDt comes back as 15/12/2026.
        Assert.Equal("15/12/2026", Field(r(1), "ChqTransDt"))
    End Sub

    <Fact>
    Public Sub NewForAccountWithOpenChequesIsOffered()
        Cheques()
        Assert.Equal("-1", Run("evOprtnTag=N", Cancel())(0))
    End Sub

    <Fact>
    Public Sub NewForAccountWithoutChequesGivesV023()
        Dim r = Run("evOprtnTag=N", Cancel())
        Assert.Equal("1", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ModifyListsOpenChequesInGrid()
        Cheques()
        Dim r = Run("evOprtnTag=M", Cancel())
        Assert.Equal("-1", r(0))
        Assert.Contains("ChequeNo=""100002""", Field(r(1), "Details_GrdXml"))
    End Sub

    <Fact>
    Public Sub CreateDoesNoWork()
        Dim r = Run("evOprtnTag=NC", Cancel(Choose("100001")))
        Assert.Equal("-1", r(0))
        ' NC answers "-1" but queues nothing in FRW_tUnAuth.
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub CancellationWaitsForApprovalThenCancels()
        Cheques()
        Dim mc = Run("evOprtnTag=MC", Cancel(Choose("100001")))
        ' Only the flagged cheque moves to SendToEdit Y. Cheque 100002 was sent with CancelFlg N
        ' and stays "ON".
        Assert.Equal("P001", Codes(mc(1)))
        Assert.Equal("OY", StatusOf("100001"))
        Assert.Equal("ON", StatusOf("100002"))
        ' pk 1 names the queue entry that the MC call just made, and that entry's saved grid still
        ' lists 100001.
        Dim u = Run("evOprtnTag=U", Cancel(pk:="1"))
        Assert.Contains("100001", Field(u(1), "Details_GrdXml"))
        ' U2 is a user other than the maker. After approval the cheque ends as "CN", CancelDt
        ' takes ChqTransDt, and the queue row is removed.
        Dim a = Run("evOprtnTag=A;evUsrId=U2", Cancel())
        Assert.Equal("P003", Codes(a(1)))
        Assert.Equal("CN", StatusOf("100001"))
        Assert.Equal("20/12/2026", Sql("SELECT CancelDt FROM SAM_tPDC WHERE ChequeNo = '100001'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub CancellationForNameWithAngleBracketsWaitsForApprovalThenCancels()
        Cheques()
        Dim t = Cancel(Choose("100001"))
        ' Index 7 is DAcctID. The value with angle brackets has to pass through queueing and
        ' approval as plain text.
        t(0)(7) = "DAcctID=A<b>"
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC", t)(1)))
        Assert.Equal("OY", StatusOf("100001"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", t)(1)))
        Assert.Equal("CN", StatusOf("100001"))
    End Sub

    <Fact>
    Public Sub ApprovalThatFailsReachesTheCallerAndRollsBack()
        Cheques()
        Run("evOprtnTag=MC", Cancel(Choose("100001")))
        ' Dropping the history table makes approval fail part way. The exception reaches the
        ' caller, and the status change is undone, leaving "OY".
        Sql("DROP TABLE SAM_tPDC_H")
        Assert.ThrowsAny(Of Exception)(Function() Run("evOprtnTag=A;evUsrId=U2", Cancel()))
        Assert.Equal("OY", StatusOf("100001"))
    End Sub

    <Fact>
    Public Sub MakerApprovingOwnCancellationAnswersFailure()
        Cheques()
        Run("evOprtnTag=MC", Cancel(Choose("100001")))
        ' With no evUsrId, the approver is the user who queued the change, so the answer is "0"
        ' and the cheque stays queued.
        Dim r = Run("evOprtnTag=A", Cancel())
        Assert.Equal("0", r(0))
        Assert.Equal("OY", StatusOf("100001"))
    End Sub

    <Fact>
    Public Sub CancellationChoosingNoOpenChequeIsRefusedWithV007()
        Cheques()
        Dim r = Run("evOprtnTag=MC", Cancel(Choose("999999")))
        Assert.Equal("0", r(0))
        Assert.Equal("V007", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectMarksWaitingChequesRejected()
        Cheques()
        Run("evOprtnTag=MC", Cancel(Choose("100001")))
        Dim r = Run("evOprtnTag=R;evUsrId=U2", Cancel())
        Assert.Equal("P004", Codes(r(1)))
        ' Reject sets SendToEdit R on the cheque and keeps the queue row, marking that row Status
        ' R.
        Assert.Equal("OR", StatusOf("100001"))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectWithNothingWaitingIsNotReportedAsDone()
        Assert.Equal("0", Run("evOprtnTag=R;evUsrId=U2", Cancel())(0))
    End Sub

    <Fact>
    Public Sub ViewListsAllChequesAndHistoryTheCancelledOne()
        Cheques()
        Run("evOprtnTag=MC", Cancel(Choose("100001")))
        Run("evOprtnTag=A;evUsrId=U2", Cancel())
        Dim v = Run("evOprtnTag=V", Cancel())
        ' V lists every cheque of the account, with the cancelled cheque as C and the other as O.
        ' H with pk 1 then reads the cancelled cheque's history row.
        Assert.Contains("Status=""C""", Field(v(1), "Details_GrdXml"))
        Assert.Contains("Status=""O""", Field(v(1), "Details_GrdXml"))
        Dim h = Run("evOprtnTag=H", Cancel(pk:="1"))
        Assert.Equal("C", Field(h(1), "Status"))
    End Sub

    <Fact>
    Public Sub ViewOfAccountWithoutChequesGivesV017()
        Dim v = Run("evOprtnTag=V", Cancel())
        Assert.Equal("1", v(0))
        Assert.Equal("V017", Codes(v(1)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedAndUpdated()
        ' NF saves a draft, G with pk 1 returns its grid, and GF rewrites that same draft row with
        ' a grid that chooses 100002.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Cancel(Choose("100001")))(1)))
        Assert.Contains("100001", Field(Run("evOprtnTag=G", Cancel(pk:="1"))(1), "Details_GrdXml"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Cancel(Choose("100002"), "1"))(1)))
        Assert.Contains("100002", Sql("SELECT ScrXml FROM FRW_tDraft WHERE PkID = 1"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesCancelledCheques()
        Cheques()
        Sql("UPDATE SAM_tPDC SET Status = 'C' WHERE ChequeNo = '100001'")
        ' D is not routed by Run. Only the cheque already at Status C is deleted.
        Dim d = Screen().FnDeleteFrmDB(Req("evLogTime=10:00;evOprtnTag=D", Cancel()))
        Assert.Equal("P004", Codes(d(1)))
        Assert.Equal("100002", Sql("SELECT group_concat(ChequeNo) FROM SAM_tPDC"))
    End Sub

    <Fact>
    Public Sub SecurityCheckOnEnablesTask()
        ' SecAmtChk is Y in the default tables, so its onchange answers TSK_ENB.
        Dim r = Screen().FnCallFrmUIEvent(Req("", Cancel()), "SecAmtChk", "onchange")
        Assert.Equal("TSK_ENB", Field(r(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItemsAreAccountsWithApprovedCheques()
        Cheques()
        Assert.Equal("001|HL|77", Field(Screen().FnRtnListItem("PDCAcct", Req("", Cancel())), "ItemCode"))
    End Sub
End Class

Public Class PDCCancelTests
    Inherits PDCCancelJobs

    Protected Overrides Function Screen() As Object
        Return New OM_PDCCancel With {.ScrXmlSchema = "SAM_tPDCCancel.xml", .ScrXmlCaption = "SAM_tPDC_Caption.xml"}
    End Function
End Class
