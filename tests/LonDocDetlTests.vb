Imports WELNONO.OM_LOANS
Imports Xunit

Public Class LonDocDetlTests
    Inherits LoanScreenTest

    Protected Overrides Function Screen() As Object
        Return New OM_LonDocDetl With {.ScrXmlSchema = "LON_tDocDetails.xml", .ScrXmlCaption = "LON_tDocDetails_Caption.xml"}
    End Function

    ''' <summary>The screen's tables: the account, and an AOD (type 76) received on recDt in the grid.</summary>
    Private Shared Function Docs(Optional ByVal prd As String = "P1", Optional ByVal recDt As String = "2026-12-01", Optional ByVal pk As String = "",
                                 Optional ByVal docType As String = "") As String()()
        ' The header carries the account, with blank dates. The documents themselves travel as
        ' ITEMDET rows in DocDetl_GrdXml: one type-76 document received on recDt, expiring
        ' 2029-12-01. docType is only filled for the DocTypeID event test.
        Return {New String() {"LON_tDocDetails", "BrID=001", "PrdID=" & prd, "AcctID=A1", "DocTypeID=" & docType, "DocRecDt=", "ExpDate="},
                New String() {"TBLCONTROL", "OprBrID=001", "DocDetl_GrdXml=<ROOT><ITEMDET DocTypeID=""76"" DocRecDt=""" & recDt & """ ExpDate=""2029-12-01"" /></ROOT>"},
                New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Protected Overrides Function Sample() As String()()
        Return Docs()
    End Function

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts with account A1 under
        ' products P1 and P2. Only P1 is listed in LON_tAODPrd, which is what makes P2 refused in
        ' CreateForProductWithoutAODIsRefused.
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID) VALUES ('001', 'P1', 'A1'), ('001', 'P2', 'A1')")
        Sql("INSERT INTO LON_tAODPrd VALUES ('P1')")
    End Sub

    ''' <summary>Enters the documents and has another user approve them (the approval's reply carries an empty message after P003).</summary>
    Private Sub Approved()
        Assert.Equal("P020", Codes(Run("evOprtnTag=NC", Docs())(1)))
        Assert.StartsWith("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Docs())(1)))
    End Sub

    <Fact>
    Public Sub CreateWaitsForApprovalThenIsApproved()
        Dim r = Run("evOprtnTag=NC", Docs())
        Assert.Equal("-1", r(0))
        Assert.Equal("P020", Codes(r(1)))
        ' While the entry waits, the document row is already written with SENDTOEDIT Y and a
        ' pending P entry in FRW_tUnAuth. Approval then sets APPROVE to Y and adds one history
        ' row.
        Assert.Equal("Y", Sql("SELECT SENDTOEDIT FROM LON_tDocDetails WHERE DocTypeID = '76'"))
        Assert.Equal("P", Sql("SELECT Status FROM FRW_tUnAuth"))
        Assert.StartsWith("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Docs())(1)))
        Assert.Equal("Y", Sql("SELECT APPROVE FROM LON_tDocDetails"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tDocDetails_H"))
    End Sub

    <Fact>
    Public Sub CreateForProductWithoutAODIsRefused()
        ' Account A1 exists under P2, but P2 has no AOD product row. The refusal comes as text
        ' rather than a code, and no document row is written.
        Dim r = Run("evOprtnTag=NC", Docs("P2"))
        Assert.Equal("0", r(0))
        Assert.Contains("not applicable for AOD", Field(r(1), "TEXT"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tDocDetails"))
    End Sub

    <Fact>
    Public Sub CreateOnAccountWithDocumentsOrUnknownAccountFails()
        Approved()
        ' Once the account's documents are approved, a second create answers 0 with E002 and
        ' leaves nothing pending.
        Dim r = Run("evOprtnTag=NC", Docs())
        Assert.Equal("0", r(0))
        Assert.Equal("E002", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth WHERE Status = 'P'"))
        ' Docs always sends account A1, so the request XML is edited to send ZZ, an account that
        ' was never seeded.
        Dim u As String() = Screen().FnSetToDB(Req("evOprtnTag=NC", Docs()).Replace("<AcctID>A1</AcctID>", "<AcctID>ZZ</AcctID>"), False)
        Assert.Equal("0", u(0))
        Assert.Equal("V023", Codes(u(1)))
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnDocuments()
        Run("evOprtnTag=NC", Docs())
        ' Without evUsrId the approver is the same user as the maker, so approval is refused and
        ' APPROVE stays N.
        Assert.Equal("V040", Codes(Run("evOprtnTag=A", Docs())(1)))
        Assert.Equal("N", Sql("SELECT APPROVE FROM LON_tDocDetails"))
    End Sub

    <Fact>
    Public Sub ApprovalWithNothingWaitingAnswers0()
        Assert.Equal("0", Run("evOprtnTag=A;evUsrId=U2", Docs())(0))
    End Sub

    <Fact>
    Public Sub NewAndModifyShowTheDocumentsAsGrid()
        Approved()
        ' After approval, both the new fetch and the modify fetch return the stored documents in
        ' the grid field.
        Assert.Contains("DocRecDt=""2026-12-01""", Field(Run("evOprtnTag=N", Docs())(1), "DocDetl_GrdXml"))
        Assert.Contains("DocTypeID=""76""", Field(Run("evOprtnTag=M", Docs())(1), "DocDetl_GrdXml"))
    End Sub

    <Fact>
    Public Sub ModifyWithoutDocumentsGivesV017()
        Assert.Equal("V017", Codes(Run("evOprtnTag=M", Docs())(1)))
    End Sub

    <Fact>
    Public Sub ChangeWaitsForApproval()
        Approved()
        ' Changes the receipt date from 2026-12-01 to 2026-12-10. The approval's own request still
        ' says 2026-12-01, yet 2026-12-10 is the approved date, so the queued grid is what gets
        ' written.
        Assert.Equal("-1", Run("evOprtnTag=MC", Docs(recDt:="2026-12-10"))(0))
        Assert.Equal("Y", Sql("SELECT SENDTOEDIT FROM LON_tDocDetails"))
        Assert.StartsWith("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Docs())(1)))
        Assert.Equal("2026-12-10", Sql("SELECT DocRecDt FROM LON_tDocDetails WHERE APPROVE = 'Y'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth WHERE Status = 'P'"))
    End Sub

    <Fact>
    Public Sub ChangeLeavesApprovedDocumentsUntilApprovedAndAfterReject()
        Approved()
        Run("evOprtnTag=MC", Docs(recDt:="2026-12-10"))
        ' SQL || joins the date and flag. The approved row stays 2026-12-01|Y while the change
        ' waits, and stays so after U2 rejects it.
        Assert.Equal("2026-12-01|Y", Sql("SELECT DocRecDt || '|' || APPROVE FROM LON_tDocDetails"))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Docs())(1)))
        Assert.Equal("2026-12-01|Y", Sql("SELECT DocRecDt || '|' || APPROVE FROM LON_tDocDetails"))
    End Sub

    <Fact>
    Public Sub PendingEntryIsFetched()
        Run("evOprtnTag=NC", Docs())
        ' Key 1 is the first queued entry in the fresh database. The blank recDt means the
        ' 2026-12-01 in the reply comes from the queue.
        Dim u = Run("evOprtnTag=U", Docs(recDt:="", pk:="1"))
        Assert.Equal("-1", u(0))
        Assert.Contains("2026-12-01", Field(u(1), "DocDetl_GrdXml"))
        Assert.Equal("ChkLstBoxLoad", Field(u(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ViewShowsApprovedDocumentsOnly()
        Run("evOprtnTag=NC", Docs())
        ' Before approval the view finds no approved documents and answers P019. After U2
        ' approves, the grid shows the expiry date.
        Assert.Equal("P019", Codes(Run("evOprtnTag=V", Docs())(1)))
        Run("evOprtnTag=A;evUsrId=U2", Docs())
        Dim v = Run("evOprtnTag=V", Docs())
        Assert.Equal("-1", v(0))
        Assert.Contains("2029-12-01", Field(v(1), "DocDetl_GrdXml"))
    End Sub

    <Fact>
    Public Sub RejectMarksDocumentsRejected()
        Run("evOprtnTag=NC", Docs())
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Docs())(1)))
        ' Rejection marks the rows with SENDTOEDIT R and clears the pending queue entry.
        Assert.Equal("R", Sql("SELECT SENDTOEDIT FROM LON_tDocDetails"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth WHERE Status = 'P'"))
    End Sub

    <Fact>
    Public Sub RejectWithNothingWaitingAnswersFailure()
        Approved()
        ' After approval nothing is waiting, so a reject answers 0 with E001.
        Dim r = Run("evOprtnTag=R;evUsrId=U2", Docs())
        Assert.Equal("0", r(0))
        Assert.Equal("E001", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub DeleteRemovesDocuments()
        Approved()
        ' Deleting the approved documents answers P002 and removes every document row.
        Assert.Equal("P002", Codes(Run("evOprtnTag=D", Docs())(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tDocDetails"))
    End Sub

    <Fact>
    Public Sub DeleteWithoutDocumentsGivesE001()
        Assert.Equal("E001", Codes(Run("evOprtnTag=D", Docs())(1)))
    End Sub

    <Fact>
    Public Sub AODTypeEventBringsTheStoredDates()
        Approved()
        ' A DocTypeID change to 76 fills the header's DocRecDt and ExpDate from the approved
        ' type-76 document, since both are blank in the request.
        Dim r = Screen().FnCallFrmUIEvent(Req("", Docs(docType:="76")), "DocTypeID", "onchange")
        Assert.Equal("2026-12-01", Field(r(1), "DocRecDt"))
        Assert.Equal("2029-12-01", Field(r(1), "ExpDate"))
    End Sub

End Class
