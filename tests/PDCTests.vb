Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Tests the post-dated cheque screen for account 77 of product HL at branch 001. Each test sends
''' requests built from Pdc through Run or a direct call. It then reads the results back with Sql.
''' </summary>
Public Class PDCTests
    Inherits ScreenTest

    ''' <summary>
    ''' Default cheque date: one month after today, in the dd/MM/yyyy form the requests carry. The
    ''' default cheque is accepted on any day the tests run, unlike the eight-month date of the V007
    ''' test.
    ''' </summary>
    Private Shared ReadOnly InMonth As String = Date.Today.AddMonths(1).ToString("dd/MM/yyyy")

    ''' <summary>
    ''' Gives a new screen object on every call, so results pass from one step to the next through
    ''' the database and not through the object.
    ''' </summary>
    Private Shared Function Screen() As OM_PDC
        Return New OM_PDC With {.ScrXmlSchema = "SAM_tPDC.xml", .ScrXmlCaption = "SAM_tPDC_Caption.xml"}
    End Function

    ''' <summary>
    ''' Builds the tables of one request: the cheque row, TBLCONTROL, TBLCONTROLDEF with the key,
    ''' and an empty TBLOMTASK. Passing Nothing for chqDt falls back to InMonth, but an empty string
    ''' is kept, because If(,) only replaces Nothing. amt "" sends a blank amount, which fetches use
    ''' and the V017 test relies on.
    ''' </summary>
    Private Shared Function Pdc(Optional ByVal amt As String = "5000", Optional ByVal pk As String = "", Optional ByVal chqDt As String = Nothing) As String()()
        Return {New String() {"SAM_tPDC", "BrID=001", "PrdID=HL", "AcctID=77", "ChequeNo=100001", "ChequeDt=" & If(chqDt, InMonth), "ChequeAmt=" & amt, "BankName=City Bank",
                              "AssetCode=", "SecAmtChk=N", "SecPercentLBound=5", "SecPercentUBound=9"},
                New String() {"TBLCONTROL", "OprBrID="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}, New String() {"TBLOMTASK"}}
    End Function

    ''' <summary>
    ''' Sends one operation and returns its answer. Tests read element 0 as the outcome ("-1", "0"
    ''' or "1") and element 1 as the reply XML.
    ''' </summary>
    Private Shared Function Run(ByVal env As String, ByVal tables()() As String) As String()
        ' Takes the text after "evOprtnTag=", which is 11 characters long. First throws when env
        ' has no tag, so every call must name one.
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req("evLogTime=10:00;" & env, tables)
        ' Single-letter tags found in "NMUVHG" are reads and go to FnFetchFrmDB. Every other tag,
        ' such as NC, MC, A, R, NF, GF or GC, saves through FnSetToDB. The length test keeps a
        ' two-letter run of the string, such as "MU", from counting as a read.
        Return If("NMUVHG".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml), Screen().FnSetToDB(xml))
    End Function

    ''' <summary>
    ''' Reads the amount of account 77's cheque, so a test can tell whether a change reached the
    ''' table or is still waiting.
    ''' </summary>
    Private Shared Function Amount() As String
        Return Sql("SELECT ChequeAmt FROM SAM_tPDC WHERE AcctID = '77'")
    End Function

    <Fact>
    Public Sub InitPageTakesOperatingBranch()
        ' With evBrId=042 in the environment, the initial page returns 042 as the operating
        ' branch.
        Dim r = Screen().FnInitPage(Req("evBrId=042", Pdc()))
        Assert.Equal("042", Field(r(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewForAccountWithoutChequesIsOffered()
        ' An account with no cheques yet answers "-1" to a new-entry fetch.
        Assert.Equal("-1", Run("evOprtnTag=N", Pdc())(0))
    End Sub

    <Fact>
    Public Sub NewForAccountWithChequesGivesV023()
        ' A create on M02 comes first, so the second new-entry fetch finds cheques and answers "1"
        ' with V023 instead of "-1".
        Run("evOprtnTag=NC;evMnuId=M02", Pdc())
        Dim r = Run("evOprtnTag=N", Pdc())
        Assert.Equal("1", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedWithHistory()
        ' On menu M02 the cheques are written at once: P020, Approved Y with LSTAPPRVDBY "Auto",
        ' status O, and one history row.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Pdc())
        Assert.Equal("P020", Codes(r(1)))
        Assert.Equal("Y|Auto|O", Sql("SELECT Approved || '|' || LSTAPPRVDBY || '|' || Status FROM SAM_tPDC"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM SAM_tPDC_H"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsQueuedThenApproved()
        ' Without evMnuId the create is queued: P006, and Approved stays N until another user
        ' approves.
        Dim r = Run("evOprtnTag=NC", Pdc())
        Assert.Equal("P006", Codes(r(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM SAM_tPDC"))
        ' The queued entry is fetched with key 1 and a blank amount, and it still shows the saved
        ' 5000.
        Dim u = Run("evOprtnTag=U", Pdc("", "1"))
        Assert.Equal("5000", Field(u(1), "ChequeAmt"))
        ' Approval as U2, a user other than the maker, gives P003, records U2 as approver and
        ' leaves no entry in FRW_tUnAuth.
        Dim a = Run("evOprtnTag=A;evUsrId=U2", Pdc())
        Assert.Equal("P003", Codes(a(1)))
        Assert.Equal("Y|U2", Sql("SELECT Approved || '|' || LSTAPPRVDBY FROM SAM_tPDC"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ApprovalThatFailsReachesTheCallerAndRollsBack()
        Run("evOprtnTag=NC", Pdc())
        ' Dropping the history table makes the approval's write fail. The exception must reach the
        ' caller, and the row must keep Approved N.
        Sql("DROP TABLE SAM_tPDC_H")
        Assert.ThrowsAny(Of Exception)(Function() Run("evOprtnTag=A;evUsrId=U2", Pdc()))
        Assert.Equal("N", Sql("SELECT Approved FROM SAM_tPDC"))
    End Sub

    <Fact>
    Public Sub MakerApprovingOwnChequesIsNotReportedAsDone()
        Run("evOprtnTag=NC", Pdc())
        ' Without evUsrId the approval runs as the same user who created the cheques. It answers
        ' "0", and the cheques stay unapproved.
        Assert.Equal("0", Run("evOprtnTag=A", Pdc())(0))
        Assert.Equal("N", Sql("SELECT Approved FROM SAM_tPDC"))
    End Sub

    <Fact>
    Public Sub RejectMarksChequesRejected()
        Run("evOprtnTag=NC", Pdc())
        ' Rejection by U2 answers P004 and sets R both on the cheque row's SendToEdit and on its
        ' queue entry.
        Dim r = Run("evOprtnTag=R;evUsrId=U2", Pdc())
        Assert.Equal("P004", Codes(r(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM SAM_tPDC"))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectWithNothingWaitingIsNotReportedAsDone()
        Run("evOprtnTag=NC;evMnuId=M02", Pdc())
        ' A create on M02 queues nothing, so a later reject answers "0".
        Assert.Equal("0", Run("evOprtnTag=R;evUsrId=U2", Pdc())(0))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesAtOnce()
        Run("evOprtnTag=NC;evMnuId=M02", Pdc())
        ' The modify fetch with a blank amount returns the stored 5000. The MC on M02 that follows
        ' writes 6000 at once with P001.
        Dim m = Run("evOprtnTag=M;evMnuId=M02", Pdc(""))
        Assert.Equal("5000", Field(m(1), "ChequeAmt"))
        Dim mc = Run("evOprtnTag=MC;evMnuId=M02", Pdc("6000"))
        Assert.Equal("P001", Codes(mc(1)))
        Assert.Equal("6000", Amount())
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsForApproval()
        Run("evOprtnTag=NC;evMnuId=M02", Pdc())
        ' On the approval menu, MC leaves the table at 5000 and sets SendToEdit Y. The M fetch
        ' already shows the queued 6000, and only U2's approval writes it.
        Run("evOprtnTag=MC", Pdc("6000"))
        Assert.Equal("5000", Amount())
        Assert.Equal("Y", Sql("SELECT SendToEdit FROM SAM_tPDC"))
        Assert.Equal("6000", Field(Run("evOprtnTag=M", Pdc(""))(1), "ChequeAmt"))
        Run("evOprtnTag=A;evUsrId=U2", Pdc("6000"))
        Assert.Equal("6000", Amount())
    End Sub

    <Fact>
    Public Sub ModifyFromAnotherBranchOfAChangeWaitingIsNotReportedAsDone()
        Run("evOprtnTag=NC;evMnuId=M02", Pdc())
        Run("evOprtnTag=MC", Pdc("6000"))
        ' While a change from branch 001 waits, an MC from branch 002 answers "0" with E001.
        Dim r = Run("evOprtnTag=MC;evBrId=002", Pdc("7000"))
        Assert.Equal("0", r(0))
        Assert.Equal("E001", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ModifyOfAccountWithoutChequesGivesV002()
        ' MC for an account that has no cheques gives V002.
        Dim r = Run("evOprtnTag=MC", Pdc())
        Assert.Equal("V002", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ModifyRefusedByTheRecordCheckIsNotReportedAsDone()
        ' The first MC answers "1" because no cheques exist. Once a cheque exists, an MC with a
        ' blank amount is refused with "0", and 5000 stays.
        Assert.Equal("1", Run("evOprtnTag=MC", Pdc())(0))
        Run("evOprtnTag=NC;evMnuId=M02", Pdc())
        Assert.Equal("0", Run("evOprtnTag=MC", Pdc(""))(0))
        Assert.Equal("5000", Amount())
    End Sub

    <Fact>
    Public Sub ViewShowsChequesAndHistoryShowsEarlierVersion()
        Run("evOprtnTag=NC;evMnuId=M02", Pdc())
        Run("evOprtnTag=A;evUsrId=U2", Pdc())
        ' View answers "-1" with the stored bank name. History with key 1 returns the earlier
        ' version's 5000.
        Dim v = Run("evOprtnTag=V", Pdc(""))
        Assert.Equal("-1", v(0))
        Assert.Equal("City Bank", Field(v(1), "BankName"))
        Dim h = Run("evOprtnTag=H", Pdc("", "1"))
        Assert.Equal("5000", Field(h(1), "ChequeAmt"))
    End Sub

    <Fact>
    Public Sub ViewOfAccountWithoutChequesGivesV002()
        ' View of an account without cheques answers "1" with V002.
        Dim v = Run("evOprtnTag=V", Pdc(""))
        Assert.Equal("1", v(0))
        Assert.Equal("V002", Codes(v(1)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' Round trip of a draft: NF saves 100 (P005), G with key 1 reads it back, and GF with key
        ' 1 replaces it with 200. GC on M02 then creates the cheque at 200 and empties FRW_tDraft.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Pdc("100"))(1)))
        Assert.Equal("100", Field(Run("evOprtnTag=G", Pdc("", "1"))(1), "ChequeAmt"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Pdc("200", "1"))(1)))
        Dim gc = Run("evOprtnTag=GC;evMnuId=M02", Pdc("200", "1"))
        Assert.Equal("-1", gc(0))
        Assert.Equal("200", Amount())
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub ChequeDatedBeyondSixMonthsIsRefusedWithV007()
        ' A cheque dated eight months ahead is refused with "0" and V007, and nothing is written.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Pdc(chqDt:=Date.Today.AddMonths(8).ToString("dd/MM/yyyy")))
        Assert.Equal("0", r(0))
        Assert.Equal("V007", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM SAM_tPDC"))
    End Sub

    <Fact>
    Public Sub CreateWithoutAmountIsRefusedWithV017()
        ' A blank amount gives V017, whose message names the cheque amount field, and no row is
        ' written.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Pdc(""))
        Assert.Equal("V017", Codes(r(1)))
        Assert.Contains("Cheque amount", r(1))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM SAM_tPDC"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAccountsCheques()
        Run("evOprtnTag=NC;evMnuId=M02", Pdc())
        ' Delete goes straight to FnDeleteFrmDB, outside Run, and removes the account's cheques
        ' with P004.
        Dim d = Screen().FnDeleteFrmDB(Req("evLogTime=10:00;evOprtnTag=D", Pdc()))
        Assert.Equal("P004", Codes(d(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM SAM_tPDC"))
    End Sub

    <Fact>
    Public Sub DeleteAnswersItsOwnResult()
        Run("evOprtnTag=NC;evMnuId=M02", Pdc())
        ' The first delete answers "-1". The second finds nothing left and answers "0".
        Assert.Equal("-1", CStr(Screen().FnDeleteFrmDB(Req("evLogTime=10:00;evOprtnTag=D", Pdc()))(0)))
        Assert.Equal("0", CStr(Screen().FnDeleteFrmDB(Req("evLogTime=10:00;evOprtnTag=D", Pdc()))(0)))
    End Sub

    <Fact>
    Public Sub SecurityCheckOffDisablesTaskAndClearsBounds()
        ' Changing SecAmtChk, sent as N by Pdc, returns task TSK_DSB and resets SecPercentUBound
        ' from the request's 9 to 0.
        Dim r = Screen().FnCallFrmUIEvent(Req("", Pdc()), "SecAmtChk", "onchange")
        Assert.Equal("TSK_DSB", Field(r(1), "evTASKNAME"))
        Assert.Equal("0", Field(r(1), "SecPercentUBound"))
    End Sub

    <Fact>
    Public Sub ListItemsAreAccountsWithApprovedCheques()
        Run("evOprtnTag=NC;evMnuId=M02", Pdc())
        ' After a create on M02, the list item code joins branch, product and account with "|":
        ' "001|HL|77".
        Assert.Equal("001|HL|77", Field(Screen().FnRtnListItem("PDCAcct", Req("", Pdc())), "ItemCode"))
    End Sub
End Class
