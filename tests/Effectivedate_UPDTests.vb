Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' The constructor seeds the account and its security row before each test.
''' </summary>
Public Class Effectivedate_UPDTests
    Inherits ScreenTest

    Private Shared Function Screen() As OM_Effectivedate_UPD
        Return New OM_Effectivedate_UPD With {.ScrXmlSchema = "Effectivedate_UPD.xml", .ScrXmlCaption = "Effectivedate_UPD_Caption.xml"}
    End Function

    ''' <summary>
    ''' SecAmtChk defaults to N with bounds 5 and 9; table 0 keeps AcctID at index 3, which
    ''' ModifyOfUnknownAccountIsRefusedWithV023 overwrites.
    ''' </summary>
    Private Shared Function Upd(Optional ByVal effDt As String = "01/03/2026", Optional ByVal matDt As String = "01/03/2027", Optional ByVal pk As String = "", Optional ByVal chk As String = "N") As String()()
        Return {New String() {"SAM_tERT", "BrID=001", "PrdID=P1", "AcctID=A1", "Effectivedt=" & effDt, "depamt=100000", "perdmnth=12", "matdt=" & matDt, "ROI=7", "freq=Q",
                    "matamt=107000", "matamtchk=Y", "SecId=S1", "PropId=PR1", "RezVal=90000", "AssetCode=", "SecAmtChk=" & chk, "SecPercentLBound=5", "SecPercentUBound=9"},
                New String() {"TBLCONTROL", "OprBrID=001"}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}, New String() {"TBLOMTASK", "TaskName="}}
    End Function

    ''' <summary>
    ''' Tables default to Upd(), and evLogTime is put in front of every environment.
    ''' </summary>
    Private Shared Function Run(ByVal env As String, Optional ByVal tables()() As String = Nothing) As String()
        Dim xml As String = Req("evLogTime=10:00;" & env, If(tables, Upd()))
        If env.Contains("evOprtnTag=D") Then Return Screen().FnDeleteFrmDB(xml)
        ' The test scans the whole env, so any C or F, "=A" or "=R" sends it to FnSetToDB: NC, MC,
        ' GC, NF, GF, A and R set, while N, M, U, V, H and G fetch; an added item containing C or
        ' F would also route to set.
        Return If(env.Contains("C") OrElse env.Contains("F") OrElse env.Contains("=A") OrElse env.Contains("=R"), Screen().FnSetToDB(xml), Screen().FnFetchFrmDB(xml))
    End Function

    ''' <summary>An update of the effective date to 01/03/2026 created and approved.</summary>
    Private Shared Sub Approved()
        ' The default user creates and U2 approves, which leaves an approved update and an empty
        ' queue.
        Run("evOprtnTag=NC")
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2")(1)))
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for each test, so these rows are seeded every time; LON_tSecDetl
    ''' takes positional values and its original dates are what the update replaces.
    ''' </summary>
    Public Sub New()
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID) VALUES ('001', 'P1', 'A1')")
        Sql("INSERT INTO LON_tSecDetl VALUES ('001', 'P1', 'A1', 'S1', 'PR1', '90000', '01/01/2026', '100000', '12', '01/01/2027', '7', 'Q', '107000')")
    End Sub

    <Fact>
    Public Sub InitPageTakesBranch()
        Assert.Equal("042", Field(Screen().FnInitPage(Req("evBrId=042", Upd()))(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewGivesDepositTermsAndModifyItsSecurity()
        ' N with a blank effective date returns the security row's current date and matamtchk Y; M
        ' returns its RezVal of 90000.
        Dim r = Run("evOprtnTag=N", Upd(""))
        Assert.Equal("01/01/2026", Field(r(1), "Effectivedt"))
        Assert.Equal("Y", Field(r(1), "matamtchk"))
        Assert.Equal("90000", Field(Run("evOprtnTag=M", Upd(""))(1), "RezVal"))
    End Sub

    <Fact>
    Public Sub CreateWaitsAndApproveUpdatesDepositWithHistory()
        ' The create already answers "Updated Successfully" while DepEffDt stays unchanged; only
        ' approval writes both dates, and H with pk 1 returns the approved entry.
        Dim r = Run("evOprtnTag=NC")
        Assert.Equal("Updated Successfully", Field(r(1), "TEXT").Trim())
        Assert.Equal("01/01/2026", Sql("SELECT DepEffDt FROM LON_tSecDetl"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2")(1)))
        Assert.Equal("01/03/2026|01/03/2027", Sql("SELECT DepEffDt || '|' || MatDt FROM LON_tSecDetl"))
        Assert.Equal("01/03/2026", Field(Run("evOprtnTag=H", Upd("", pk:="1"))(1), "Effectivedt"))
    End Sub

    <Fact>
    Public Sub ApproveWritesThePendingEntryNotTheCheckersRequest()
        ' The checker's request carries Upd's default date, yet the stored date is the maker's, so
        ' approval applies the queued entry.
        Run("evOprtnTag=NC", Upd("15/03/2026"))
        Run("evOprtnTag=A;evUsrId=U2")
        Assert.Equal("15/03/2026", Sql("SELECT DepEffDt FROM LON_tSecDetl"))
    End Sub

    <Fact>
    Public Sub RefusedOrFailedApprovalAnswersFailure()
        ' Approval by the maker answers 0 with P010; once the security row is gone, approval by U2
        ' answers 0 with E014.
        Run("evOprtnTag=NC")
        Dim r = Run("evOprtnTag=A")
        Assert.Equal("0|P010", r(0) & "|" & Codes(r(1)))
        Sql("DELETE FROM LON_tSecDetl")
        r = Run("evOprtnTag=A;evUsrId=U2")
        Assert.Equal("0|E014", r(0) & "|" & Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ViewShowsStoredUpdateOrV002()
        ' Before any approval View answers V002; afterwards it returns the stored effective date.
        Assert.Equal("V002", Codes(Run("evOprtnTag=V")(1)))
        Approved()
        Assert.Equal("01/03/2026", Field(Run("evOprtnTag=V", Upd(""))(1), "Effectivedt"))
    End Sub

    <Fact>
    Public Sub ModifyIsQueuedShownAndRejected()
        ' MC queues even with nothing stored (P006); U with pk 1 shows it, and rejection by U2
        ' answers P004 and leaves the queue row with Status R.
        Assert.Equal("P006", Codes(Run("evOprtnTag=MC")(1)))
        Assert.Equal("01/03/2026", Field(Run("evOprtnTag=U", Upd("", pk:="1"))(1), "Effectivedt"))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2")(1)))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectWithNothingWaitingAnswersFailure()
        ' With nothing waiting a rejection answers 0 with E001.
        Dim r = Run("evOprtnTag=R;evUsrId=U2")
        Assert.Equal("0|E001", r(0) & "|" & Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ModifyOfUnknownAccountIsRefusedWithV023()
        Dim t = Upd()
        ' Replaces the AcctID entry with an account that was never seeded.
        t(0)(3) = "AcctID=A9"
        Dim r = Run("evOprtnTag=MC", t)
        Assert.Equal("0|V023", r(0) & "|" & Codes(r(1)))
    End Sub

    <Fact>
    Public Sub DeleteRemovesStoredUpdate()
        ' Delete answers P004 on this screen and clears LON_tEffDtUpd.
        Approved()
        Assert.Equal("P004", Codes(Run("evOprtnTag=D")(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tEffDtUpd"))
    End Sub

    <Fact>
    Public Sub DeleteAnswersItsOwnResult()
        ' The second delete finds nothing left and answers 0.
        Approved()
        Assert.Equal("-1", Run("evOprtnTag=D")(0))
        Assert.Equal("0", Run("evOprtnTag=D")(0))
    End Sub

    <Fact>
    Public Sub DeleteOfUpdateNotOnFileTellsV023()
        ' With nothing on file Delete answers V023.
        Assert.Equal("V023", Codes(Run("evOprtnTag=D")(1)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedChangedFetchedAndCreated()
        ' NF and GF both answer P005, G shows the changed date, and GC without M02 queues it, so
        ' the drafts count 0 and the queue counts 1, read together as "0|1".
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF")(1)))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Upd("02/03/2026", pk:="1"))(1)))
        Assert.Equal("02/03/2026", Field(Run("evOprtnTag=G", Upd("", pk:="1"))(1), "Effectivedt"))
        Run("evOprtnTag=GC", Upd(pk:="1"))
        Assert.Equal("0|1", Sql("SELECT (SELECT COUNT(*) FROM FRW_tDraft) || '|' || COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ListItemsAndUIEvent()
        ' The product master row feeds the LoanProduct list; the CHKSecAmt click with SecAmtChk N
        ' turns SecPercentUBound from 9 to 0.
        Sql("INSERT INTO LON_tPrdMst VALUES ('P1', 'Loan against deposit')")
        Assert.Contains("<ItemCode>P1</ItemCode>", Screen().FnRtnListItem("LoanProduct", Req("", Upd())))
        Assert.Equal("0", Field(Screen().FnCallFrmUIEvent(Req("", Upd()), "CHKSecAmt", "Click")(1), "SecPercentUBound"))
    End Sub

    <Fact>
    Public Sub MaturityBeforeEffectiveDateIsRefused()
        ' A maturity a month before the effective date is refused with that message, and nothing
        ' is queued.
        Dim r = Run("evOprtnTag=NC", Upd("01/03/2026", "01/02/2026"))
        Assert.Equal("Check Maturity Date", Field(r(1), "TEXT"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub
End Class
