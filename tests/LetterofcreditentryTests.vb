Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' The entry screen keeps the connection of each fetch and save open under its key (user, screen
''' or menu, time), so each call here has a time of its own.
''' </summary>
Public Class LetterofcreditentryTests
    Inherits ScreenTest

    ''' <summary>
    ''' Shared by every instance, so it keeps rising across the tests of this class; Run formats it
    ''' to five digits, making the first call's time end in 10:00001 and the second's in 10:00002,
    ''' which keeps each call's connection key apart.
    ''' </summary>
    Private Shared tick As Integer

    Public Sub New()
        ' xUnit builds a new instance for each Fact, so every test starts from this seed: menu M01
        ' maps to product LC, letter 1 is approved and letter 2 is not, and both are OPEN.
        Sql("INSERT INTO LON_tMnuPrd (MnuID, PrdID) VALUES ('M01', 'LC')")
        Sql("INSERT INTO LON_tLCCreation (BrID, PrdID, AcctID, TypeOfLC, Status, Approve) VALUES ('001', 'LC', '1', 'IRR', 'OPEN', 'Y'), ('001', 'LC', '2', 'IRR', 'OPEN', 'N')")
    End Sub

    ''' <summary>
    ''' A fresh screen per call, so no object state carries from one call to the next; only the
    ''' database does.
    ''' </summary>
    Private Shared Function Screen() As OM_Letterofcreditentry
        Return New OM_Letterofcreditentry With {.ScrXmlSchema = "LON_tLCEntry.xml", .ScrXmlCaption = "LON_tLCEntry_Caption.xml"}
    End Function

    ''' <summary>
    ''' Status defaults to CLOSED so a save visibly changes a seeded OPEN letter; fetches pass "" so
    ''' the status in the answer can only come from the database, and pk fills HDU_PK_ID, which the
    ''' U fetch uses to pick the queued entry.
    ''' </summary>
    Private Shared Function Entry(Optional ByVal status As String = "CLOSED", Optional ByVal acct As String = "1", Optional ByVal pk As String = "") As String()()
        Return {New String() {"LON_tLCCreation", "BrID=001", "PrdID=LC", "AcctID=" & acct, "TypeOfLC=", "Status=" & status, "TxnID=T9", "Remarks=paid"},
                New String() {"TBLCONTROL", "OprBrID="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    ''' <summary>
    ''' D goes to delete, the single letters M and U go to fetch, and everything else (MC, A, R)
    ''' goes to save; the length check keeps "" and "MU", which Contains also accepts, out of the
    ''' fetch branch.
    ''' </summary>
    Private Shared Function Run(ByVal env As String, ByVal tables()() As String) As String()
        tick += 1
        Dim xml As String = Req(env & ";evDateTime=2026-12-15 10:" & tick.ToString("00000"), tables)
        ' Substring(11) drops the 11-character "evOprtnTag=" prefix; First throws if env carries
        ' no tag.
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        If tag = "D" Then Return Screen().FnDeleteFrmDB(xml, False)
        Return If("MU".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml, False), Screen().FnSetToDB(xml))
    End Function

    Private Shared Function Status(Optional ByVal acct As String = "1") As String
        Return Sql("SELECT Status FROM LON_tLCCreation WHERE AcctID = @a", "@a", acct)
    End Function

    <Fact>
    Public Sub InitPageTakesBranchAndTheMenusProduct()
        Dim r = Screen().FnInitPage(Req("evBrId=042", Entry()), False)
        Assert.Equal("042", Field(r(1), "BrID"))
        Assert.Equal("LC", Field(r(1), "PrdID"))
    End Sub

    <Fact>
    Public Sub ModifyFetchShowsTheLettersEntry()
        ' Status is blank in the request, so OPEN and IRR are read from the seeded row.
        Dim m = Run("evOprtnTag=M", Entry(""))
        Assert.Equal("-1", m(0))
        Assert.Equal("OPEN", Field(m(1), "Status"))
        Assert.Equal("IRR", Field(m(1), "TypeOfLC"))
    End Sub

    <Fact>
    Public Sub ModifyFetchOfUnapprovedLetterGivesV002()
        Dim m = Run("evOprtnTag=M", Entry("", "2"))
        Assert.Equal("0", m(0))
        Assert.Equal("V002", Codes(m(1)))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesTheEntry()
        ' Per the test names, menu M02 writes at once, while the default menu queues the change
        ' for a checker.
        Dim r = Run("evOprtnTag=MC;evMnuId=M02", Entry())
        Assert.Equal("-1", r(0))
        Assert.Equal("P001", Codes(r(1)))
        Assert.Equal("CLOSED", Status())
        Assert.Equal("T9", Sql("SELECT TxnID FROM LON_tLCCreation WHERE AcctID = '1'"))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuOfUnknownLetterGivesV023()
        Dim r = Run("evOprtnTag=MC;evMnuId=M02", Entry(acct:="7"))
        Assert.Equal("0", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuIsQueuedAndApproved()
        ' The queued change leaves the row OPEN; the U fetch with pk 1 shows the queued CLOSED,
        ' and only approval by a second user (U2) writes it along with ApprvdBy.
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC", Entry())(1)))
        Assert.Equal("OPEN", Status())
        Dim u = Run("evOprtnTag=U", Entry("", pk:="1"))
        Assert.Equal("CLOSED", Field(u(1), "Status"))
        Dim a = Run("evOprtnTag=A;evUsrId=U2", Entry())
        Assert.Equal("P003", Codes(a(1)))
        Assert.Equal("CLOSED|U2", Sql("SELECT Status || '|' || ApprvdBy FROM LON_tLCCreation WHERE AcctID = '1'"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuQueuesTheMakersStamp()
        Run("evOprtnTag=MC", Entry())
        Assert.Equal("U1", Field(Run("evOprtnTag=U", Entry("", pk:="1"))(1), "LstModBy"))
    End Sub

    <Fact>
    Public Sub ApprovalWritesTheQueuedEntryNotTheCheckersRequest()
        Run("evOprtnTag=MC", Entry())
        ' The checker sends OPEN, yet CLOSED is stored, so approval applies the queued entry
        ' rather than the request.
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Entry("OPEN"))(1)))
        Assert.Equal("CLOSED", Status())
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnEntry()
        Run("evOprtnTag=MC", Entry())
        ' Without evUsrId the request runs as the maker, the same user whose stamp the queued
        ' entry carries as LstModBy.
        Assert.Equal("V040", Codes(Run("evOprtnTag=A", Entry())(1)))
        Assert.Equal("OPEN", Status())
    End Sub

    <Fact>
    Public Sub RejectMarksTheQueuedEntryRejected()
        Run("evOprtnTag=MC", Entry())
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Entry())(1)))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ApprovalOrRejectThatWritesNothingAnswers0AndReleasesTheDatabase()
        Run("evOprtnTag=MC", Entry())
        ' The last call, a direct save answering -1, shows that the failed approval and the reject
        ' of letter 2, which has nothing queued, left the database usable.
        Assert.Equal("0", Run("evOprtnTag=A", Entry())(0))
        Dim r = Run("evOprtnTag=R;evUsrId=U2", Entry(acct:="2"))
        Assert.Equal("0", r(0))
        Assert.Equal("E001", Codes(r(1)))
        Assert.Equal("-1", Run("evOprtnTag=MC;evMnuId=M02", Entry())(0))
    End Sub

    <Fact>
    Public Sub ApprovalOfALetterThatIsGoneIsNotReportedApproved()
        Run("evOprtnTag=MC", Entry())
        ' Removing the letter after queuing means approval has no row to write, so the entry must
        ' stay pending (P).
        Sql("DELETE FROM LON_tLCCreation WHERE AcctID = '1'")
        Dim a = Run("evOprtnTag=A;evUsrId=U2", Entry())
        Assert.Equal("0", a(0))
        Assert.Equal("E001", Codes(a(1)))
        Assert.Equal("P", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub DeleteAndUIEventGiveTheScreenBack()
        ' The answer echoes the request's CLOSED while the stored status stays OPEN.
        Dim d = Run("evOprtnTag=D", Entry())
        Assert.Equal("-1", d(0))
        Assert.Equal("CLOSED", Field(d(1), "Status"))
        Assert.Equal("OPEN", Status())
        Assert.Equal("CLOSED", Field(Screen().FnCallFrmUIEvent(Req("", Entry()), "CBOStatus", "onchange")(1), "Status"))
    End Sub

    <Fact>
    Public Sub ListItemsAreLoanProducts()
        Sql("INSERT INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('LC', 'Letter of credit')")
        Assert.Equal("Letter of credit", Field(Screen().FnRtnListItem("LoanProduct", Req("", Entry())), "ItemDesc"))
    End Sub
End Class
