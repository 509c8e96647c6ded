Imports WELNONO.OM_LOANS
Imports Xunit

Public Class LON_InsuranceTests
    Inherits AcctScreenTest

    Protected Overrides Function Screen() As Object
        Return New OM_LON_Insurance With {.ScrXmlSchema = "LON_Insurance.xml", .ScrXmlCaption = "LON_Insurance_Caption.xml"}
    End Function

    ''' <summary>A policy that passes the screen's checks, with the values given ("Col=Value") in place of the defaults; "pk=n" sets HDU_PK_ID.</summary>
    Private Shared Function Pol(ByVal ParamArray vals() As String) As String()()
        ' Policoendt 2099-12-31 follows Policostdt 2099-01-01, so the default policy passes the
        ' date check. Overriding it with "Policoendt=2098-12-31" puts the end a day before the
        ' start, which the refusal test relies on. The policy row points at branch 001, product
        ' HL, account A1 and customer C1, the same keys that Account seeds.
        Dim row = Values(("BrID=001;PrdID=HL;AcctID=A1;AssetCode=;SecAmtChk=N;cusid=C1;Acctname=;Accstatus=;Sancdate=;Disbstat=;Lontenure=;Expdate=;" &
                "Insuexecby=Bank;Comminu=;Loanroi=;Loanemi=;Policynatur=Life;Policover=;Insurtype=Term;Polino=PL1;policer=CR1;Polibene=;Policostdt=2099-01-01;" &
                "Policoendt=2099-12-31;Poliprstdt=2099-01-01;Poliprendt=2099-12-31;Lstprpaidt=2099-01-01;Lstnxtdudt=2099-02-01;Preamt=1000;Gsttax=;Toprem=;" &
                "Prpayfr=Yearly;Polinomi=;Popapar=;Addicovdet=;Addrdetail=Main road;Processedby=;ID=;contdet=;pk="), vals)
        ' The pk pair is filtered out, so it never becomes a SAM_tERT column. Its value, empty
        ' unless a test passes "pk=n", becomes HDU_PK_ID of TBLCONTROLDEF. The other three tables
        ' carry blank control values.
        Return {New String() {"SAM_tERT"}.Concat(row.Where(Function(x) x.Key <> "pk").Select(Function(x) x.Key & "=" & x.Value)).ToArray(),
                New String() {"TBLCONTROL", "OprBrID="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & row("pk")}, New String() {"TBLOMTASK", "TaskName="}}
    End Function

    Private Shared Sub Account()
        ' Seeds the loan account the default policy refers to. The New test reads MemLName back as
        ' Acctname and EMI back as Loanemi.
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, CusID, MemLName, AccStatus, SanctionDt, Tenure, ROI, EMI) " &
            "VALUES ('001', 'HL', 'A1', 'C1', 'Asha Rao', 'L', '2026-01-02', '120', '9.5', '12900')")
    End Sub

    ''' <summary>Account A1 with a policy a checker approved.</summary>
    Private Sub Approved()
        Account()
        Run("evOprtnTag=NC", Pol())
        ' evUsrId=U2 makes the approver a user other than the one who created the entry. The
        ' SecTDS and Prdchange tests show that an approval without it answers 0 with P010.
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Pol())(1)))
    End Sub

    <Fact>
    Public Sub InitPageTakesBranchFromEnvironment()
        ' FnInitPage is called directly rather than through Run. The environment says branch 042
        ' while the row says 001, and both OprBrID and BrID come back as 042.
        Dim r = Screen().FnInitPage(Req("evBrId=042", Pol()))
        Assert.Equal("042", Field(r(1), "OprBrID"))
        Assert.Equal("042", Field(r(1), "BrID"))
    End Sub

    <Fact>
    Public Sub NewShowsAccountHolderAndLoanTerms()
        Account()
        ' With the account seeded, N answers -1 and fills the account holder and EMI from
        ' LON_tInstEnt. Refusals in this file answer 1 or 0 instead.
        Dim r = Run("evOprtnTag=N", Pol())
        Assert.Equal("-1", r(0))
        Assert.Equal("Asha Rao", Field(r(1), "Acctname"))
        Assert.Equal("12900", Field(r(1), "Loanemi"))
    End Sub

    <Fact>
    Public Sub CreateIsQueuedAndApprovalWritesPolicyAndHistory()
        Account()
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Pol())(1)))
        Run("evOprtnTag=A;evUsrId=U2", Pol())
        ' The policy row and exactly one LON_tInsurance_H history row are checked only after U2's
        ' approval, not after the create.
        Assert.Equal("PL1", Sql("SELECT Polino FROM LON_tInsurance WHERE AcctID = 'A1'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tInsurance_H"))
    End Sub

    <Fact>
    Public Sub CreateWithPolicyEndingBeforeItStartsIsRefused()
        Account()
        ' The end date is one day before the start date, so the answer is 1 with a message naming
        ' Policy End date. FRW_tUnAuth stays empty because nothing was queued.
        Dim r = Run("evOprtnTag=NC", Pol("Policoendt=2098-12-31"))
        Assert.Equal("1", r(0))
        Assert.Contains("Policy End date", Field(r(1), "TEXT"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub CreateWithoutPolicyNumberIsRefused()
        Account()
        ' A blank policy number is refused with a message containing mandatory.
        Assert.Contains("mandatory", Field(Run("evOprtnTag=NC", Pol("Polino="))(1), "TEXT"))
    End Sub

    <Fact>
    Public Sub ModifyShowsStoredPolicy()
        Approved()
        ' Polino and Insurtype are sent blank, so the PL1 and Term in the answer must come from
        ' the stored approved policy.
        Dim m = Run("evOprtnTag=M", Pol("Polino=", "Insurtype="))
        Assert.Equal("PL1", Field(m(1), "Polino"))
        Assert.Equal("Term", Field(m(1), "Insurtype"))
    End Sub

    <Fact>
    Public Sub ChangeIsQueuedAndApproved()
        Approved()
        Assert.Equal("P006", Codes(Run("evOprtnTag=MC", Pol("Polino=PL2"))(1)))
        ' While PL2 waits for approval, an M fetch already shows the pending PL2 rather than the
        ' stored PL1.
        Assert.Equal("PL2", Field(Run("evOprtnTag=M", Pol("Polino="))(1), "Polino"))
        Run("evOprtnTag=A;evUsrId=U2", Pol())
        Assert.Equal("PL2", Sql("SELECT Polino FROM LON_tInsurance"))
    End Sub

    <Fact>
    Public Sub PendingEntryIsFetchedByItsKey()
        Account()
        Run("evOprtnTag=NC", Pol("Polino=PL9"))
        ' The test relies on the single queued entry having key 1, so a U fetch with pk=1 returns
        ' its PL9.
        Assert.Equal("PL9", Field(Run("evOprtnTag=U", Pol("pk=1"))(1), "Polino"))
    End Sub

    <Fact>
    Public Sub ViewWhileChangePendingShowsStoredPolicy()
        Approved()
        Run("evOprtnTag=MC", Pol("Polino=PL2"))
        ' Unlike M, V shows the approved PL1 while the change is pending, and sets
        ' evRecModifiedStatus to Y to flag the waiting change.
        Dim v = Run("evOprtnTag=V", Pol("Polino="))
        Assert.Equal("PL1", Field(v(1), "Polino"))
        Assert.Equal("Y", Field(v(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub HistoryShowsEarlierPolicy()
        Approved()
        Run("evOprtnTag=MC", Pol("Polino=PL2"))
        Run("evOprtnTag=A;evUsrId=U2", Pol())
        ' After PL2 is approved, history key 1 still holds the earlier PL1.
        Assert.Equal("PL1", Field(Run("evOprtnTag=H", Pol("Polino=", "pk=1"))(1), "Polino"))
    End Sub

    <Fact>
    Public Sub RejectMarksEntryRejected()
        Account()
        Run("evOprtnTag=NC", Pol())
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Pol())(1)))
        ' The rejected entry stays in FRW_tUnAuth with status R rather than being removed.
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectWithNothingPendingFails()
        Account()
        ' With nothing queued, R answers 0 with E001.
        Dim r = Run("evOprtnTag=R;evUsrId=U2", Pol())
        Assert.Equal("0", r(0))
        Assert.Equal("E001", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        Account()
        ' Draft cycle: NF saves draft D1 (P005), G fetches it by key 1, GF updates it to D2 (P005
        ' again), and GC turns it into a queued create (P006). After that, FRW_tDraft holds no
        ' rows.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Pol("Polino=D1"))(1)))
        Assert.Equal("D1", Field(Run("evOprtnTag=G", Pol("Polino=", "pk=1"))(1), "Polino"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Pol("Polino=D2", "pk=1"))(1)))
        Assert.Equal("P006", Codes(Run("evOprtnTag=GC", Pol("Polino=D2", "pk=1"))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesPolicy()
        Approved()
        ' Delete of an approved policy answers -1 and removes its row.
        Assert.Equal("-1", Run("evOprtnTag=D", Pol())(0))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tInsurance"))
    End Sub

    <Fact>
    Public Sub SecurityAmountCheckEnablesTask()
        ' The control name and event are passed with the request. SecAmtChk=Y gives TSK_ENB,
        ' whereas the SecValue tests show that N gives TSK_DSB.
        Dim r = Screen().FnCallFrmUIEvent(Req("", Pol("SecAmtChk=Y")), "SecAmtChk", "onchange")
        Assert.Equal("TSK_ENB", Field(r(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItemsArePolicies()
        Approved()
        ' FnRtnListItem answers a single string, read with Field directly. Its ItemDesc is the
        ' policy number PL1.
        Assert.Equal("PL1", Field(Screen().FnRtnListItem("Insurance", Req("", Pol())), "ItemDesc"))
    End Sub
End Class
