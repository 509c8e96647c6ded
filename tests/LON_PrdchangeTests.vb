Imports WELNONO.OM_LOANS
Imports Xunit

Public Class LON_PrdchangeTests
    Inherits ScreenTest

    ''' <summary>
    ''' Typed as OM_LON_Prdchange rather than Object, and each call builds a new screen instance.
    ''' </summary>
    Private Shared Function Screen() As OM_LON_Prdchange
        Return New OM_LON_Prdchange With {.ScrXmlSchema = "LON_Prdchange.xml", .ScrXmlCaption = "LON_Prdchange_Caption.xml"}
    End Function

    ''' <summary>
    ''' Only three values vary: reason, pk (which becomes HDU_PK_ID) and chk (which becomes
    ''' SecAmtChk). Chg("") sends a blank reason, which NC refuses with V002. Index 3 of the first
    ''' table is the AcctID pair.
    ''' </summary>
    Private Shared Function Chg(Optional ByVal reason As String = "Moved to salary loan", Optional ByVal pk As String = "", Optional ByVal chk As String = "N") As String()()
        Return {New String() {"Lon_tprdchange", "BrID=001", "PrdID=P1", "AcctID=A1", "NewPrdID=P2", "Reason=" & reason, "Attachment=letter.pdf", "TxnID=", "AssetCode=",
                    "SecAmtChk=" & chk, "SecPercentLBound=5", "SecPercentUBound=9"},
                New String() {"TBLCONTROL", "OprBrID=001"}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}, New String() {"TBLOMTASK", "TaskName="}}
    End Function

    Private Shared Function Run(ByVal env As String, Optional ByVal tables()() As String = Nothing) As String()
        ' evLogTime=10:00 is put in front of every environment.
        Dim xml As String = Req("evLogTime=10:00;" & env, If(tables, Chg()))
        ' The routing looks only at env, not at the evLogTime prefix, and D is tested first.
        If env.Contains("evOprtnTag=D") Then Return Screen().FnDeleteFrmDB(xml)
        ' Any C or F anywhere in env, or =A or =R, sends the request to FnSetToDB. For example,
        ' NC, MC, NF, GF and GC contain C or F, and "evOprtnTag=A;evUsrId=U2" matches =A. N, M, V,
        ' U, G and H contain none of these, so they go to FnFetchFrmDB.
        Return If(env.Contains("C") OrElse env.Contains("F") OrElse env.Contains("=A") OrElse env.Contains("=R"), Screen().FnSetToDB(xml), Screen().FnFetchFrmDB(xml))
    End Function

    Public Sub New()
        ' xUnit builds a new instance per test, so each test starts with products P1 and P2 and
        ' account A1 on P1. This gives the move from P1 to P2 both ends.
        Sql("INSERT INTO LON_tPrdMst VALUES ('P1', 'Personal loan'), ('P2', 'Salary loan')")
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, SanctionAmt) VALUES ('001', 'P1', 'A1', '100000')")
    End Sub

    <Fact>
    Public Sub InitPageTakesBranch()
        ' The branch comes back from the environment's evBrId, not from OprBrID=001 in the tables.
        Assert.Equal("042", Field(Screen().FnInitPage(Req("evBrId=042", Chg()))(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewAndModifyFetchOfAccountWithoutRequest()
        ' N and M both answer -1 for A1 even though no change request exists yet.
        Assert.Equal("-1", Run("evOprtnTag=N")(0))
        Assert.Equal("-1", Run("evOprtnTag=M")(0))
    End Sub

    <Fact>
    Public Sub CreateFilesRequestUnderTxnIDAndApproveMovesAccount()
        Dim r = Run("evOprtnTag=NC")
        Assert.Equal("P006", Codes(r(1)))
        Assert.Contains("Txn id:0011", r(1))
        ' Before approval, the request row holds TxnID 0011 with status P.
        Assert.Equal("0011|P", Sql("SELECT TxnID || '|' || Status FROM LON_tPrdChange"))
        ' Approval by U2 answers P003 and moves A1 to product P2. History key 1 then shows status
        ' A, and the PRDCHANGE sequence for branch 001 stands at 1.
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2")(1)))
        Assert.Equal("P2", Sql("SELECT PrdID FROM LON_tInstEnt"))
        Assert.Equal("A", Field(Run("evOprtnTag=H", Chg(pk:="1"))(1), "Status"))
        Assert.Equal("1", Sql("SELECT LastValue FROM FRW_tSequence WHERE Purpose = 'PRDCHANGE' AND BrID = '001'"))
    End Sub

    <Fact>
    Public Sub RefusedOrFailedApprovalAnswersFailure()
        Run("evOprtnTag=NC")
        ' An approval without evUsrId answers 0 with P010.
        Dim r = Run("evOprtnTag=A")
        Assert.Equal("0|P010", r(0) & "|" & Codes(r(1)))
        Sql("DELETE FROM LON_tInstEnt")
        r = Run("evOprtnTag=A;evUsrId=U2")
        ' Once the account is gone, an approval by U2 answers 0 with E014, so a move that cannot
        ' be made is not reported as approved.
        Assert.Equal("0|E014", r(0) & "|" & Codes(r(1)))
    End Sub

    <Fact>
    Public Sub SecondRequestForAccountIsRefusedAndViewShowsFirst()
        ' V before any request answers V002.
        Assert.Equal("V002", Codes(Run("evOprtnTag=V")(1)))
        Run("evOprtnTag=NC")
        ' A second NC for the same account answers a code starting with V023. V with a blank
        ' reason then shows the first request's reason.
        Assert.StartsWith("V023", Codes(Run("evOprtnTag=NC")(1)))
        Assert.Equal("Moved to salary loan", Field(Run("evOprtnTag=V", Chg(""))(1), "Reason"))
    End Sub

    <Fact>
    Public Sub ModifyIsQueuedShownAndRejected()
        ' MC queues a request even though none was filed before.
        Assert.Equal("P006", Codes(Run("evOprtnTag=MC")(1)))
        Assert.Equal("Moved to salary loan", Field(Run("evOprtnTag=U", Chg("", "1"))(1), "Reason"))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2")(1)))
        ' Rejection by U2 leaves the request at status R and the account still on P1.
        Assert.Equal("R|P1", Sql("SELECT Status || '|' || (SELECT PrdID FROM LON_tInstEnt) FROM LON_tPrdChange"))
    End Sub

    <Fact>
    Public Sub RejectWithNothingWaitingAnswersFailure()
        Dim r = Run("evOprtnTag=R;evUsrId=U2")
        ' With nothing waiting, R answers 0 with E001 and no request row appears.
        Assert.Equal("0|E001", r(0) & "|" & Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tPrdChange"))
    End Sub

    <Fact>
    Public Sub ModifyOfUnknownAccountIsRefusedWithV023()
        Dim t = Chg()
        ' Swaps the AcctID pair for A9, an account that is not seeded.
        t(0)(3) = "AcctID=A9"
        Dim r = Run("evOprtnTag=MC", t)
        Assert.Equal("0|V023", r(0) & "|" & Codes(r(1)))
    End Sub

    <Fact>
    Public Sub DeleteRemovesRequest()
        Run("evOprtnTag=NC")
        ' Deleting a filed request answers P004 and removes its row.
        Assert.Equal("P004", Codes(Run("evOprtnTag=D")(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tPrdChange"))
    End Sub

    <Fact>
    Public Sub DeleteAnswersItsOwnResult()
        Run("evOprtnTag=NC")
        Assert.Equal("-1", Run("evOprtnTag=D")(0))
        ' The second delete finds nothing left and answers 0.
        Assert.Equal("0", Run("evOprtnTag=D")(0))
    End Sub

    <Fact>
    Public Sub DeleteOfRequestNotOnFileTellsV023()
        ' With no request on file, delete answers V023.
        Assert.Equal("V023", Codes(Run("evOprtnTag=D")(1)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedChangedFetchedAndCreated()
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF")(1)))
        ' GF changes the draft's reason to Better rate, which G then shows. GC turns the draft
        ' into a queued request and leaves FRW_tDraft empty.
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Chg("Better rate", "1"))(1)))
        Assert.Equal("Better rate", Field(Run("evOprtnTag=G", Chg("", "1"))(1), "Reason"))
        Assert.Equal("P006", Codes(Run("evOprtnTag=GC", Chg(pk:="1"))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub ListItemsAndUIEvent()
        Assert.Contains("<ItemCode>P2</ItemCode>", Screen().FnRtnListItem("LoanProduct", Req("", Chg())))
        ' This screen's task toggle is CHKSecAmt on Click, not SecAmtChk onchange as on the other
        ' screens.
        Assert.Equal("TSK_ENB", Field(Screen().FnCallFrmUIEvent(Req("", Chg(chk:="Y")), "CHKSecAmt", "Click")(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub RequestWithoutReasonIsRefusedWithV002()
        ' A blank reason is refused with a code starting with V002, and nothing is stored.
        Dim r = Run("evOprtnTag=NC", Chg(""))
        Assert.StartsWith("V002", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tPrdChange"))
    End Sub
End Class
