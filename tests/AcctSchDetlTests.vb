Imports System.Text.RegularExpressions
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.OM_LOANS
Imports Xunit

Public Class AcctSchDetlTests
    Inherits ScreenTest

    ''' <summary>
    ''' Prepended to every request that Rq builds, so each test runs on the same business date; this
    ''' matches RevDate and the business date in TBLCONTROL.
    ''' </summary>
    Private Const Env As String = "evBusnsDt=15-12-2026"
    ''' <summary>
    ''' The product's interest parameters, stored in LON_tPrdIntParam and also sent in TBLCONTROL.
    ''' Tests switch the repayment type by replacing the text &gt;EFI&lt;, which occurs only in
    ''' IntRepayType, with &gt;DBM&lt; or &gt;EMIFR&lt;.
    ''' </summary>
    Private Const IntParam As String = "<NewDataSet><ITEMDET><IntRepayType>EFI</IntRepayType><IntRepayFreq>M</IntRepayFreq><IntRateType>FLT</IntRateType>" &
        "<IRTAllowOverride>True</IRTAllowOverride><ICTAllowOverride>False</ICTAllowOverride><ICmpFAllowOverride>False</ICmpFAllowOverride><ICmpFTAllowOverride>False</ICmpFTAllowOverride>" &
        "<ICFAllowOverride>False</ICFAllowOverride><ICFTAllowOverride>False</ICFTAllowOverride><PDCTAllowOverride>False</PDCTAllowOverride><IRFAllowOverride>False</IRFAllowOverride>" &
        "<IRFTAllowOverride>False</IRFTAllowOverride><IRepTAllowOverride>False</IRepTAllowOverride><ICapFAllowOverride>False</ICapFAllowOverride><ICapFTAllowOverride>False</ICapFTAllowOverride>" &
        "<IAFAllowOverride>False</IAFAllowOverride><IAFTAllowOverride>False</IAFTAllowOverride><IDFAllowOverride>False</IDFAllowOverride><IDFTAllowOverride>False</IDFTAllowOverride></ITEMDET></NewDataSet>"

    Public Sub New()
        ' Rows of other modules: the branch, the product with its rate slab and interest parameters, the loan account 500 and its balances.
        Sql("INSERT INTO SAM_tBrMst (BrID, BrName) VALUES ('001', 'Main')")
        ' Its description is what fetches return in DPrdID.
        Sql("INSERT INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('HL', 'Home loan')")
        Sql("INSERT INTO LON_tPrdIntParam (PrdID, ParamXml) VALUES ('HL', @x)", "@x", IntParam)
        ' One slab at 12 percent covers 0 to 10000000 in amount and 0 to 400 months, effective
        ' before the revision date, so any revision of account 500 finds a rate of 12.
        Sql("INSERT INTO LON_tIntSlab (PrdID, EffDate, FromAmt, ToAmt, FromMonths, ToMonths, ROI) VALUES ('HL', '2026-01-01', 0, 10000000, 0, 400, 12)")
        ' Account 500 was opened for 120000 over 12 months and is already approved. The dates here
        ' are written day first with slashes, while the slab date above is year first, and the
        ' screen is expected to show both kinds in its own dash form.
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, MemLName, LnAmt, TenureMonths, TenureDays, OpeningDt, ExpiryDt, RepayStDt, IntVariance, IntVarRate, SplRateID, Approved) " &
            "VALUES ('001', 'HL', '500', 'Asha', '120000', '12', '0', '15/10/2026', '15/10/2027', '15/11/2026', '', '0', '', 'Y')")
        ' The account's own rate row, dated at opening; a foreclosure reports this date instead of
        ' the revision date.
        Sql("INSERT INTO LON_tIntRateDetl (BrID, PrdID, AcctID, EffDate, GrossROI, NetROI) VALUES ('001', 'HL', '500', '15/10/2026', 12, 12)")
        ' The outstanding amount is 100000, and that is the loan amount revised. The stored EMI
        ' 10662 comes back as the current installment on a New fetch.
        Sql("INSERT INTO LON_tAcctBaln (BrID, PrdID, AcctID, TotOs, AdvColln, TotPrinDueFrm, EMIAmt, DmdStarted) VALUES ('001', 'HL', '500', '100000', '0', '0', '10662', 'Y')")
    End Sub

    Private Shared Function Screen() As OM_AcctSchDetl
        Return New OM_AcctSchDetl With {.ScrXmlSchema = "LON_tAcctSchDetl.xml", .ScrXmlCaption = "LON_tAcctSchDetl_Caption.xml"}
    End Function

    ''' <summary>A request for account 500: a rephase on 15-12-2026 to 12 months at 12%, with the values given ("Col=Value") replacing the defaults.</summary>
    Private Shared Function Rq(ByVal envs As String, ParamArray vals() As String) As String
        ' Defaults for a rephase of 100000 over 12 months at 12 percent. RevLnAmt appears in both
        ' LON_tAcctSchDetl and LON_tInstEnt, and an override replaces only the first of these.
        Dim tables()() As String = {
            New String() {"LON_tAcctSchDetl", "BrID=001", "DBrID=", "PrdID=HL", "DPrdID=", "AcctID=500", "RevID=1", "RevDate=15-12-2026", "EffDate=", "PurPose=Rephase", "RevType=",
                          "RevLnAmt=100000", "RevDays=0", "RevMonths=12", "RevExpDate=15-10-2027", "RevIntVariance=", "RevIntVarRate=0", "conEMI=N", "EMiNew="},
            New String() {"LON_tAcctBaln", "TotOs=100000", "LstDmdDt=", "NxtDmdDt=", "TotPrinDueFrm=0"},
            New String() {"LON_tInstEnt", "LnAmt=120000", "TenureDays=0", "TenureMonths=12", "OpeningDt=15-10-2026", "ExpiryDt=15-10-2027", "IntVariance=", "IntVarRate=0", "SplRateID=", "RevLnAmt=100000"},
            New String() {"TBLCONTROL", "BusnsDate=15-12-2026", "OprBrID=001", "AcctName=Asha", "PrdName=", "Scheme=", "PreviousRevisedDate=", "SplRate=", "AdvColln=0", "Emidt=", "CurrEMI=10662",
                          "CurROI=", "CurTenure=", "ROI=", "Rate=", "IntParam=" & IntParam, "EMI=", "ProROI=12", "TmpRevMon=12", "ReOptn=", "TenureOptn=", "ExtendedMonths=0", "RevTenure=12",
                          "EFI=", "PrinRepayamt=", "FirstmonInstAmt=", "RestMonInstAmt=", "RepaySch=", "RepayTemp="},
            New String() {"TBLCONTROLDEF", "HDU_PK_ID="},
            New String() {"TBLOMTASK", "CTLID=", "ENABLE=", "VISIBLE=", "READONLY=", "ROWHIDE=", "CLEARCTL=", "FOCUSTOCTRL="}}
        ' Each override is "Col=Value". Splitting at the first "=" only keeps any "=" inside the
        ' value intact.
        For Each v As String In vals
            Dim p() As String = v.Split("="c, 2)
            ' Skip(1) leaves out the table name at index 0. The first table with a column of that
            ' name is chosen, and a column found in no table makes First throw, so a mistyped
            ' override fails the test instead of being ignored.
            Dim t As String() = tables.First(Function(tb) tb.Skip(1).Any(Function(c) c.StartsWith(p(0) & "=")))
            ' The string array is changed in place, and the arrays in tables are the same objects,
            ' so the request built below sees the new value.
            t(Array.FindIndex(t, Function(c) c.StartsWith(p(0) & "="))) = v
        Next
        ' The fixed business date comes first and the caller's settings follow after a semicolon,
        ' even when the caller passes none.
        Return Req(Env & ";" & envs, tables)
    End Function

    ''' <summary>An event of the screen; the connection it leaves open under the request's key is closed.</summary>
    Private Shared Function UiEvent(ByVal ctrl As String, ByVal xml As String) As String()
        ' Every event is raised as ServerClick on the named control.
        Try
            Return Screen().FnCallFrmUIEvent(xml, ctrl, "ServerClick")
        Finally
            ' This runs in Finally, so the connection is closed even when the event throws and is
            ' not left open for the next test.
            Call New DAComCon().FuncCloseConnection("U1M012026-12-1510:00:00")
        End Try
    End Function

    <Fact>
    Public Sub InitPageTakesBranchAndBusinessDate()
        ' The environment gives branch 042 and RevDate is sent empty: the page takes its operating
        ' branch from the environment and fills RevDate with the business date.
        Dim r = Screen().FnInitPage(Rq("evBrId=042", "RevDate="))
        Assert.Equal("042", Field(r(1), "OprBrID"))
        Assert.Equal("15-12-2026", Field(r(1), "RevDate"))
    End Sub

    <Fact>
    Public Sub NewFetchesAccountAndNextRevisionNumber()
        ' With no revision stored, the next revision number is 1. RevLnAmt is the outstanding
        ' 100000, and EMI is the stored 10662.
        Dim r = Screen().FnFetchFrmDB(Rq("evOprtnTag=N"))
        Assert.Equal("-1", r(0))
        Assert.Equal("Home loan", Field(r(1), "DPrdID"))
        Assert.Equal("1", Field(r(1), "RevID"))
        Assert.Equal("100000", Field(r(1), "RevLnAmt"))
        Assert.Equal("10662", Field(r(1), "EMI"))
    End Sub
    ''' <summary>
    ''' Builds the request with Rq and saves through FnSetToDB, passing "False" as its second
    ''' argument.
    ''' </summary>
    Private Shared Function SetToDB(ByVal envs As String, ParamArray vals() As String) As String()
        Return Screen().FnSetToDB(Rq(envs, vals), "False")
    End Function

    Private Shared Function Rev() As String
        ' Gives "Approved|SendToEdit|RevMonths|EFI" for revision 1 of account 500, or Nothing when
        ' that row is missing, which the tests check with Assert.Null.
        Return Sql("SELECT Approved || '|' || SendToEdit || '|' || RevMonths || '|' || EFI FROM LON_tAcctSchDetl WHERE AcctID = '500' AND RevID = '1'")
    End Function

    <Fact>
    Public Sub NewIsRefusedAfterCollectionInTheMonth()
        ' A demand in the business month that is fully paid (PaidAmt equals DemandAmt) makes a New
        ' fetch answer 1 with the message Can Not Modify This Month.
        Sql("INSERT INTO LON_tDemand (BrID, PrdID, AcctID, DemandDt, DemandAmt, PaidAmt) VALUES ('001', 'HL', '500', '2026-12-01', 10662, 10662)")
        Dim r = Screen().FnFetchFrmDB(Rq("evOprtnTag=N"))
        Assert.Equal("1", r(0))
        Assert.Contains("Can Not Modify This Month", r(1))
    End Sub

    <Fact>
    Public Sub NewIsRefusedWhileRevisionAwaitsApproval()
        ' A create outside menu M02 leaves the revision waiting, and the next New fetch reports
        ' Approval Pending.
        SetToDB("evOprtnTag=NC")
        Dim r = Screen().FnFetchFrmDB(Rq("evOprtnTag=N"))
        Assert.Contains("Approval Pending", r(1))
    End Sub

    <Fact>
    Public Sub RateOfInterestTakesProductSlabOnRevisionDate()
        ' The rate comes from the product slab, which gives 12 and is formatted with two decimals.
        Dim r = UiEvent("BTNRateofInterest", Rq("evOprtnTag=NC"))
        Assert.Equal("-1", r(0))
        Assert.Equal("12.00", Field(r(1), "Rate"))
    End Sub

    <Fact>
    Public Sub RateOfInterestAnswersRevisionDateAsScreenShowsIt()
        Assert.Contains("EffDate=""15-12-2026""", Field(UiEvent("BTNRateofInterest", Rq("evOprtnTag=NC"))(1), "ROI"))
    End Sub

    <Fact>
    Public Sub RateOfInterestForForeclosureAnswersAccountRateDateAsScreenShowsIt()
        ' For a foreclosure the ROI answer is dated at the account's opening rate row, not at the
        ' revision date.
        Assert.Contains("EffDate=""15-10-2026""", Field(UiEvent("BTNRateofInterest", Rq("evOprtnTag=NC", "PurPose=Foreclosure"))(1), "ROI"))
    End Sub

    <Fact>
    Public Sub RepaymentScheduleListsTwelveInstallments()
        Dim r = UiEvent("BTNRepSch", Rq("evOprtnTag=NC"))
        Assert.Equal("-1", r(0))
        ' Twelve months give twelve RPYLIST elements in RepayTemp.
        Assert.Equal(12, Regex.Matches(Field(r(1), "RepayTemp"), "<RPYLIST>").Count)
    End Sub

    <Fact>
    Public Sub RepaymentScheduleOfFetchedScreenStartsAfterRevisionDate()
        ' Setting Emidt to the current installment date makes the screen count as fetched; the
        ' schedule then starts with installment 1, due on the first day of the month after the
        ' revision.
        Dim r = UiEvent("BTNRepSch", Rq("evOprtnTag=NC", "Emidt=15-11-2026"))
        Assert.StartsWith("<NewDataSet><RPYLIST><InstNo>1</InstNo><DueDate>01/01/2027</DueDate>", Field(r(1), "RepayTemp"))
    End Sub

    <Fact>
    Public Sub RepaymentCalculatorGivesEqualInstallment()
        Dim r = UiEvent("BTNRepayCalc", Rq("evOprtnTag=NC"))
        ' A level installment: 100000 at 1 percent a month over 12 months is 100000 × 0.01 ×
        ' 1.01^12 / (1.01^12 − 1) = 1000 × 1.126825 / 0.126825 ≈ 8884.88.
        Assert.Equal("8884.88", Field(r(1), "EFI"))
    End Sub

    <Fact>
    Public Sub RepaymentCalculatorGivesPrincipalInstallmentOfDbmProduct()
        Dim r = UiEvent("BTNRepayCalc", Rq("evOprtnTag=NC", "IntParam=" & IntParam.Replace(">EFI<", ">DBM<")))
        Assert.Equal("", Codes(r(1)))
        ' With type DBM and no error code, the calculator fills PrinRepayamt with 9333.33 instead
        ' of EFI.
        Assert.Equal("9333.33", Field(r(1), "PrinRepayamt"))
    End Sub

    <Fact>
    Public Sub RepaymentCalculatorGivesInstallmentsOfEmifrProduct()
        Dim r = UiEvent("BTNRepayCalc", Rq("evOprtnTag=NC", "IntParam=" & IntParam.Replace(">EFI<", ">EMIFR<")))
        Assert.Equal("", Codes(r(1)))
        ' For EMIFR the first and the later installments are the same level amount, 8884.88.
        Assert.Equal("8884.88", Field(r(1), "FirstmonInstAmt"))
        Assert.Equal("8884.88", Field(r(1), "RestMonInstAmt"))
    End Sub

    <Fact>
    Public Sub EmiChangeWorksOutRevisedTenure()
        ' With a new EMI of 9000, 100000 at 1 percent a month takes about 11.8 payments (−ln(1 −
        ' 1000/9000) / ln 1.01), and the screen reports a tenure of 12. EFI echoes the 9000 given.
        Dim r = UiEvent("BTNRepayCalc", Rq("evOprtnTag=NC", "PurPose=EMIChange", "EMiNew=9000"))
        Assert.Equal("12", Field(r(1), "RevTenure"))
        Assert.Equal("9000", Field(r(1), "EFI"))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuSavesApprovedRevisionWithHistory()
        ' On menu M02 the revision is saved approved (P020), with SendToEdit N, the 8884.88
        ' installment and one history row.
        Dim r = SetToDB("evOprtnTag=NC;evMnuId=M02")
        Assert.Equal("-1", r(0))
        Assert.Equal("P020", Codes(r(1)))
        Assert.Equal("Y|N|12|8884.88", Rev())
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tAcctSchDetl_H"))
    End Sub

    <Fact>
    Public Sub TenureOverThreeHundredMonthsIsRefused()
        ' 301 months is refused with V331 and nothing is stored; 300 is the largest tenure the
        ' test name allows.
        Dim r = SetToDB("evOprtnTag=NC;evMnuId=M02", "RevMonths=301")
        Assert.Equal("0", r(0))
        Assert.Equal("V331", Codes(r(1)))
        Assert.Null(Rev())
    End Sub

    <Fact>
    Public Sub CreateWithoutPurposeGivesV017()
        ' An empty purpose gives V017 and stores no revision.
        Dim r = SetToDB("evOprtnTag=NC;evMnuId=M02", "PurPose=")
        Assert.Equal("V017", Codes(r(1)))
        Assert.Null(Rev())
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsQueuedShownAndApproved()
        Assert.Equal("P006", Codes(SetToDB("evOprtnTag=NC")(1)))
        ' Outside M02 the row is stored unapproved with SendToEdit Y, but already with the
        ' computed installment.
        Assert.Equal("N|Y|12|8884.88", Rev())
        ' A U fetch by key 1 shows the queued purpose and reports evRecModifiedStatus Y.
        Dim u = Screen().FnFetchFrmDB(Rq("evOprtnTag=U", "HDU_PK_ID=1"))
        Assert.Equal("Rephase", Field(u(1), "PurPose"))
        Assert.Equal("Y", Field(u(1), "evRecModifiedStatus"))
        Dim a = SetToDB("evOprtnTag=A;evUsrId=U2")
        Assert.Equal("P003", Codes(a(1)))
        Assert.Equal("Y|N|12|8884.88", Rev())
        ' Approval records the rate source: id 1, taken from the slab.
        Assert.Equal("1|SLAB", Sql("SELECT IRId || '|' || IRSrc FROM LON_tAcctSchDetl"))
        ' After approval, no FRW_tUnAuth row is left at all.
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ApprovalKeepsRevisedTenure()
        ' RevTenure 30 differs from RevMonths 12. After approval, RevMonths reads 30, so the
        ' stored months come from RevTenure. Substring(0, 6) leaves out the EFI, which no longer
        ' matches a 12-month term.
        SetToDB("evOprtnTag=NC", "RevTenure=30")
        SetToDB("evOprtnTag=A;evUsrId=U2")
        Assert.Equal("Y|N|30", Rev().Substring(0, 6))
    End Sub

    <Fact>
    Public Sub ApprovedRateChangeBecomesAccountRate()
        ' A rate change approved at once on M02 sets 11.5 percent.
        SetToDB("evOprtnTag=NC;evMnuId=M02", "PurPose=ROIChange", "ProROI=11.5")
        ' A New fetch one month later, with both the environment date and BusnsDate moved, shows
        ' 11.5 as the account's current rate.
        Assert.Equal("11.5", Field(Screen().FnFetchFrmDB(Rq("evOprtnTag=N;evBusnsDt=15-01-2027", "BusnsDate=15-01-2027"))(1), "CurROI"))
    End Sub

    <Fact>
    Public Sub RejectMarksQueuedEntryRejected()
        SetToDB("evOprtnTag=NC")
        ' The rejection answers P004 and marks the queued FRW_tUnAuth entry R.
        Dim r = SetToDB("evOprtnTag=R;evUsrId=U2")
        Assert.Equal("P004", Codes(r(1)))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectEndsPendingRevision()
        SetToDB("evOprtnTag=NC")
        SetToDB("evOprtnTag=R;evUsrId=U2")
        ' After the rejection, a New fetch no longer reports Approval Pending.
        Assert.DoesNotContain("Approval Pending", Screen().FnFetchFrmDB(Rq("evOprtnTag=N"))(1))
    End Sub

    <Fact>
    Public Sub ModifyFetchShowsLatestRevisionWithInstallment()
        SetToDB("evOprtnTag=NC;evMnuId=M02")
        Dim r = Screen().FnFetchFrmDB(Rq("evOprtnTag=M;evMnuId=M02"))
        Assert.Equal("-1", r(0))
        Assert.Equal("Rephase", Field(r(1), "PurPose"))
        ' The fetched EFI, 10661.85, is the level installment of the original 120000 at 1 percent
        ' over 12 months (1200 × 1.126825 / 0.126825), not the 8884.88 stored for the revision.
        Assert.Equal("10661.85", Field(r(1), "EFI"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuIsQueued()
        SetToDB("evOprtnTag=NC;evMnuId=M02")
        ' A change outside M02 at 10 percent answers P001.
        Dim r = SetToDB("evOprtnTag=MC", "ProROI=10")
        Assert.Equal("P001", Codes(r(1)))
        ' The stored row keeps 8884.88 and only gets SendToEdit Y, while one pending entry waits
        ' in FRW_tUnAuth.
        Assert.Equal("Y|Y|12|8884.88", Rev())
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM FRW_tUnAuth WHERE Status = 'P'"))
    End Sub

    <Fact>
    Public Sub OtherControlHidesRevisionFieldsForForeclosure()
        ' Choosing Foreclosure in the purpose combo returns task rows, among them one for the
        ' schedule button BTNRepSch.
        Dim r = UiEvent("CBOPurPose", Rq("evOprtnTag=NC", "PurPose=Foreclosure"))
        Assert.Equal("-1", r(0))
        Assert.Contains("<CTLID>BTNRepSch</CTLID>", r(1))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesAtOnce()
        SetToDB("evOprtnTag=NC;evMnuId=M02")
        Dim r = SetToDB("evOprtnTag=MC;evMnuId=M02", "ProROI=10")
        Assert.Equal("P001", Codes(r(1)))
        ' On M02 the change is written at once. At 10 percent a year, r = 0.1/12, and 100000 × r ×
        ' (1 + r)^12 / ((1 + r)^12 − 1) ≈ 833.33 × 1.104713 / 0.104713 ≈ 8791.59.
        Assert.Equal("Y|N|12|8791.59", Rev())
    End Sub

    <Fact>
    Public Sub ViewShowsRevision()
        SetToDB("evOprtnTag=NC;evMnuId=M02")
        Dim r = Screen().FnFetchFrmDB(Rq("evOprtnTag=V"))
        Assert.Equal("-1", r(0))
        ' View shows the account's opening date in the screen's dash form.
        Assert.Equal("15-10-2026", Field(r(1), "OpeningDt"))
    End Sub

    <Fact>
    Public Sub ViewOfUnknownRevisionGivesP019()
        ' RevID 9 was never stored: view answers 0 with P019.
        Dim r = Screen().FnFetchFrmDB(Rq("evOprtnTag=V", "RevID=9"))
        Assert.Equal("0", r(0))
        Assert.Equal("P019", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub HistoryShowsStoredAmounts()
        SetToDB("evOprtnTag=NC;evMnuId=M02")
        ' H by key 1 returns the stored installment 8884.88 from the history row written on the
        ' direct create.
        Dim r = Screen().FnFetchFrmDB(Rq("evOprtnTag=H", "HDU_PK_ID=1"))
        Assert.Equal("-1", r(0))
        Assert.Equal("8884.88", Field(r(1), "EFI"))
    End Sub

    <Fact>
    Public Sub HistoryShowsAccountDatesAsScreenShowsThem()
        SetToDB("evOprtnTag=NC;evMnuId=M02")
        Assert.Equal("15-10-2026", Field(Screen().FnFetchFrmDB(Rq("evOprtnTag=H", "HDU_PK_ID=1"))(1), "OpeningDt"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' Draft flow: NF saves (P005), G fetches by key 1, GF updates with 90000 (P005), and GC
        ' submits for approval (P006). Submitting removes the draft.
        Assert.Equal("P005", Codes(SetToDB("evOprtnTag=NF")(1)))
        Dim g = Screen().FnFetchFrmDB(Rq("evOprtnTag=G", "HDU_PK_ID=1"))
        Assert.Equal("100000", Field(g(1), "RevLnAmt"))
        Assert.Equal("P005", Codes(SetToDB("evOprtnTag=GF", "HDU_PK_ID=1", "RevLnAmt=90000")(1)))
        ' The update rewrites the draft's stored screen XML, which now contains 90000.
        Assert.Contains("90000", Sql("SELECT ScrXml FROM FRW_tDraft"))
        Assert.Equal("P006", Codes(SetToDB("evOprtnTag=GC", "HDU_PK_ID=1")(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub DraftCreatedOnDirectMenuIsDeleted()
        SetToDB("evOprtnTag=NF")
        ' Submitting a draft on M02 saves the revision approved (P020) and also deletes the draft.
        Assert.Equal("P020", Codes(SetToDB("evOprtnTag=GC;evMnuId=M02", "HDU_PK_ID=1")(1)))
        Assert.Equal("Y|N|12|8884.88", Rev())
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesRevision()
        SetToDB("evOprtnTag=NC;evMnuId=M02")
        ' Delete goes through FnDeleteFrmDB on M02 and removes revision 1 completely.
        Dim r = Screen().FnDeleteFrmDB(Rq("evOprtnTag=D;evMnuId=M02"))
        Assert.Equal("P002", Codes(r(1)))
        Assert.Null(Rev())
    End Sub

    <Fact>
    Public Sub DeleteOfMissingRevisionIsNotDone()
        ' With no revision stored, delete answers 0 and V023.
        Dim r = Screen().FnDeleteFrmDB(Rq("evOprtnTag=D;evMnuId=M02"))
        Assert.Equal("0", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ListItemsOfferSpecialRates()
        ' A special rate row with rate −1 is enough for its code to appear in the SplRt list
        ' items.
        Sql("INSERT INTO LON_tSplRate (SplRateID, SplRateDesc, Rate) VALUES ('STAFF', 'Staff', -1)")
        Assert.Contains("<ItemCode>STAFF</ItemCode>", Screen().FnRtnListItem("SplRt", Rq("")))
    End Sub

    <Fact>
    Public Sub RevisionNumberIsGeneratedThenTaken()
        Dim om = Screen()
        ' Generating a number does not use it up, so it still gives 1; FnSetRevID takes 1 and the
        ' next generate for the same key gives 2.
        Assert.Equal("1", om.FnGenerateRevID("K1", "REV"))
        Assert.Equal("1", om.FnSetRevID("K1", "REV"))
        Assert.Equal("2", om.FnGenerateRevID("K1", "REV"))
    End Sub
End Class
