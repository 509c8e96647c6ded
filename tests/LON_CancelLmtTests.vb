Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Tests of the limit-cancellation screen. This class has its own Screen and Run instead of a
''' master base. The constructor seeds loan account A1 with a sanction of 100000 and 60000 drawn, so
''' 40000 is undrawn.
''' </summary>
Public Class LON_CancelLmtTests
    Inherits ScreenTest

    ''' <summary>
    ''' Each call builds a new screen bound to the cancellation schema and caption files.
    ''' </summary>
    Private Shared Function Screen() As OM_LON_CancelLmt
        Return New OM_LON_CancelLmt With {.ScrXmlSchema = "LON_CancelLmt.xml", .ScrXmlCaption = "LON_CancelLmt_Caption.xml"}
    End Function

    ''' <summary>
    ''' The defaults describe account A1 with a cancellation of 40000, the whole undrawn part
    ''' (100000 − 60000). chk feeds SecAmtChk for the click test, with bounds 5 and 9 that an untick
    ''' should clear. TBLOMTASK is sent with a blank TaskName.
    ''' </summary>
    Private Shared Function Ert(Optional ByVal amt As String = "40000", Optional ByVal purpose As String = "Limit Cancellation", Optional ByVal pk As String = "", Optional ByVal chk As String = "N") As String()()
        Return {New String() {"SAM_tERT", "BrID=001", "PrdID=P1", "AcctID=A1", "Purpose=" & purpose, "SancAmt=100000", "LnAmt=60000", "ExEMI=2000", "ExROI=10", "ExTenr=36",
                    "LnCancelAmt=" & amt, "RTEN=36", "REMI=2000", "Osamt=55000", "SchOsamt=55000", "SchBeginDt=", "AssetCode=", "SecAmtChk=" & chk, "SecPercentLBound=5", "SecPercentUBound=9"},
                New String() {"TBLCONTROL", "OprBrID=001"}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}, New String() {"TBLOMTASK", "TaskName="}}
    End Function

    ''' <summary>
    ''' Routes by the environment text. Any string with evOprtnTag=D goes to delete. A string
    ''' containing C or F, or an =A or =R approval or rejection, goes to FnSetToDB, so NC, MC, NF,
    ''' GF and GC all write. N, M, U, V, H and G fetch. The log time is fixed at 10:00.
    ''' </summary>
    Private Shared Function Run(ByVal env As String, Optional ByVal tables()() As String = Nothing) As String()
        Dim xml As String = Req("evLogTime=10:00;" & env, If(tables, Ert()))
        If env.Contains("evOprtnTag=D") Then Return Screen().FnDeleteFrmDB(xml)
        Return If(env.Contains("C") OrElse env.Contains("F") OrElse env.Contains("=A") OrElse env.Contains("=R"), Screen().FnSetToDB(xml), Screen().FnFetchFrmDB(xml))
    End Function

    ''' <summary>A cancellation of 40000 created and approved.</summary>
    Private Shared Sub Approved()
        ' The maker's create waits with P006, and U2 approves it with P003.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC")(1)))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2")(1)))
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this row is inserted again before each one.
    ''' </summary>
    Public Sub New()
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, SanctionAmt, LnAmt, EMI, ROI, Tenure, OsAmt, SchBeginDt) VALUES ('001', 'P1', 'A1', '100000', '60000', '2000', '10', '36', '55000', '01/01/2026')")
    End Sub

    <Fact>
    Public Sub InitPageTakesBranch()
        Assert.Equal("042", Field(Screen().FnInitPage(Req("evBrId=042", Ert()))(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewGivesUndrawnSanction()
        ' With the amount left blank, New proposes the undrawn sanction: 100000 − 60000 = 40000.
        Assert.Equal("40000", Field(Run("evOprtnTag=N", Ert(""))(1), "LnCancelAmt"))
    End Sub

    <Fact>
    Public Sub NewPartPaymentGivesRevisedEMIOverRemainingTenure()
        ' The schedule start is set twelve months before today, so the months gone stay the same
        ' on any run date. The expected new schedule begins on the first of next month.
        Sql("UPDATE LON_tInstEnt SET SchBeginDt = @d", "@d", Date.Today.AddMonths(-12).ToString("dd/MM/yyyy"))
        Dim r = Run("evOprtnTag=N", Ert("", "Part Payment"))
        Assert.Equal("40369.05|55000|23|2637.71|" & New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(1).ToString("dd/MM/yyyy"),
            String.Join("|", {"SchOsamt", "Osamt", "RTEN", "REMI", "SchBeginDt"}.Select(Function(f) Field(r(1), f))))
    End Sub

    <Fact>
    Public Sub ModifyFetchOfAccountWithoutCancellationGivesItsFigures()
        ' With no cancellation on file, the fetch still succeeds and returns the account's
        ' schedule start from LON_tInstEnt.
        Dim r = Run("evOprtnTag=M", Ert(""))
        Assert.Equal("-1", r(0))
        Assert.Equal("01/01/2026", Field(r(1), "SchBeginDt"))
    End Sub

    <Fact>
    Public Sub ModifyFetchOfAccountWithStoredCancellationShowsIt()
        ' After an approved cancellation, the fetch returns its stored amount of 40000.
        Approved()
        Dim r = Run("evOprtnTag=M", Ert(""))
        Assert.Equal("-1|40000", r(0) & "|" & Field(r(1), "LnCancelAmt"))
    End Sub

    <Fact>
    Public Sub ApproveLowersSanctionAndKeepsHistory()
        ' Approval lowers the sanction by the cancelled amount, 100000 − 40000, and the value is
        ' read back as 60000.0. History entry 1 and the view both show the 40000.
        Approved()
        Assert.Equal("60000.0", Sql("SELECT SanctionAmt FROM LON_tInstEnt"))
        Assert.Equal("40000", Field(Run("evOprtnTag=H", Ert(pk:="1"))(1), "LnCancelAmt"))
        Assert.Equal("40000", Field(Run("evOprtnTag=V", Ert(""))(1), "LnCancelAmt"))
    End Sub

    <Fact>
    Public Sub ApprovalOfAccountThatIsGoneAnswersFailure()
        ' The account is removed between queueing and approval, so the approval answers status 0
        ' with E014.
        Run("evOprtnTag=NC")
        Sql("DELETE FROM LON_tInstEnt")
        Dim r = Run("evOprtnTag=A;evUsrId=U2")
        Assert.Equal("0|E014", r(0) & "|" & Codes(r(1)))
    End Sub

    <Fact>
    Public Sub MakerApprovalAnswersFailure()
        ' The maker approving the maker's own entry is refused with status 0 and P010.
        Run("evOprtnTag=NC")
        Dim r = Run("evOprtnTag=A")
        Assert.Equal("0|P010", r(0) & "|" & Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ModifyIsQueuedShownAndRejected()
        ' A modify confirm queues with P006 even with nothing stored yet. U reads 30000 back, and
        ' U2's rejection sets the queue entry's Status to R.
        Assert.Equal("P006", Codes(Run("evOprtnTag=MC", Ert("30000"))(1)))
        Assert.Equal("30000", Field(Run("evOprtnTag=U", Ert("", pk:="1"))(1), "LnCancelAmt"))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2")(1)))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectWithNothingWaitingAnswersFailure()
        ' Rejecting with no queue entry answers status 0 with E001.
        Dim r = Run("evOprtnTag=R;evUsrId=U2")
        Assert.Equal("0|E001", r(0) & "|" & Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ViewOfAccountWithoutCancellationGivesV002()
        ' View of an account with no cancellation answers V002.
        Assert.Equal("V002", Codes(Run("evOprtnTag=V")(1)))
    End Sub

    <Fact>
    Public Sub DeleteRemovesCancellation()
        ' Delete answers P004 and removes the row from LON_tLmtCancel.
        Approved()
        Assert.Equal("P004", Codes(Run("evOprtnTag=D")(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tLmtCancel"))
    End Sub

    <Fact>
    Public Sub DeleteAnswersItsOwnResult()
        ' The first delete succeeds; the second finds no row and answers 0.
        Approved()
        Assert.Equal("-1", Run("evOprtnTag=D")(0))
        Assert.Equal("0", Run("evOprtnTag=D")(0))
    End Sub

    <Fact>
    Public Sub DeleteOfCancellationNotOnFileTellsV023()
        ' Deleting when no cancellation exists answers V023.
        Assert.Equal("V023", Codes(Run("evOprtnTag=D")(1)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedChangedFetchedAndCreated()
        ' The draft is saved, changed to 35000 and fetched. GC without M02 then queues it with
        ' P006 and empties FRW_tDraft.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF")(1)))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Ert("35000", pk:="1"))(1)))
        Assert.Equal("35000", Field(Run("evOprtnTag=G", Ert("", pk:="1"))(1), "LnCancelAmt"))
        Assert.Equal("P006", Codes(Run("evOprtnTag=GC", Ert(pk:="1"))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub ListItemsGivePurposes()
        ' The CancelLmtPurpose list includes Part Payment.
        Assert.Contains("Part Payment", Screen().FnRtnListItem("CancelLmtPurpose", Req("", Ert())))
    End Sub

    <Fact>
    Public Sub UnticksSecurityCheckClearsBounds()
        ' Clicking the check while it is ticked answers TSK_ENB; while it is unticked, the lower
        ' bound that was sent as 5 comes back as 0.
        Assert.Equal("TSK_ENB", Field(Screen().FnCallFrmUIEvent(Req("", Ert(chk:="Y")), "CHKSecAmt", "Click")(1), "evTASKNAME"))
        Assert.Equal("0", Field(Screen().FnCallFrmUIEvent(Req("", Ert()), "CHKSecAmt", "Click")(1), "SecPercentLBound"))
    End Sub

    <Fact>
    Public Sub CancellingMoreThanUndrawnIsRefusedWithV404()
        ' 45000 is more than the 40000 undrawn, so the create is refused with V404 and nothing is
        ' queued.
        Dim r = Run("evOprtnTag=NC", Ert("45000"))
        Assert.Equal("V404", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ModifyCancellingMoreThanUndrawnIsRefusedWithV404()
        ' The modify confirm uses the same limit: 45000 is refused with status 0 and V404.
        Dim r = Run("evOprtnTag=MC", Ert("45000"))
        Assert.Equal("0|V404", r(0) & "|" & Codes(r(1)))
    End Sub
End Class
