Imports Xunit

''' <summary>The receipt number screen; ReceiptNoModification_BRSTests runs the same tests on its BRS twin.</summary>
Public Class ReceiptNoModificationTests
    Inherits ScreenTest

    ''' <summary>
    ''' Overridable so the BRS subclass gets its own class here. Run calls it, which is why Run is
    ''' an instance method and not Shared as in the cheque tests.
    ''' </summary>
    Protected Overridable Function Screen() As Object
        Return New WELNONO.OM_ReceiptNoModification With {.ScrXmlSchema = "DEP_tDupCertDetl.xml", .ScrXmlCaption = "DEP_tDupCertDetl_Caption.xml"}
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test. It adds two FD
    ''' receipts at branch 001, A1 with R100 and A2 with R200, and the head GL01 that the GL head
    ''' event looks up.
    ''' </summary>
    Public Sub New()
        Sql("INSERT INTO DEP_tDepReceipt (BrID, PrdID, AcctID, ReceiptNo) VALUES ('001', 'FD', 'A1', 'R100'), ('001', 'FD', 'A2', 'R200')")
        Sql("INSERT INTO GL_tHeadMst (GLHeadID, GLHeadName) VALUES ('GL01', 'Deposits')")
    End Sub

    ''' <summary>
    ''' Builds a request that by default changes A1's receipt R100 to R900. newNo is the replacement
    ''' and rcptNo the receipt looked up, so after an approval tests pass rcptNo "R900" to find the
    ''' record by its new number. pk fills HDU_PK_ID for queue, history and draft fetches.
    ''' </summary>
    Private Shared Function Rcpt(Optional ByVal newNo As String = "R900", Optional ByVal acct As String = "A1", Optional ByVal rcptNo As String = "R100", Optional ByVal pk As String = "") As String()()
        Return {New String() {"DEP_tDupCertDetl", "AcctID=" & acct, "BrID=001", "DBrID=", "PrdID=FD", "DPrdID=", "ReceiptNo=" & rcptNo, "DepAmt=", "Remarks=lost", "NewReceiptNo=" & newNo},
                New String() {"TBLCONTROL", "OprBrID=", "NewReceiptNo=", "CurrentRcptNo=", "GLHeadID="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Private Function Run(ByVal env As String, ByVal tables()() As String) As String()
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req(env, tables)
        ' Tag D goes to FnDeleteFrmDB. Every call in these tests passes False as the second
        ' argument.
        If tag = "D" Then Return Screen().FnDeleteFrmDB(xml, False)
        ' One-letter tags in "NMUVHG" are reads and the rest are saves. The length test comes
        ' first here, so a longer tag never reaches Contains.
        Return If(tag.Length = 1 AndAlso "NMUVHG".Contains(tag), Screen().FnFetchFrmDB(xml, False), Screen().FnSetToDB(xml, False))
    End Function

    ''' <summary>
    ''' Reads one column from the TBLCONTROL table of a reply. NewReceiptNo is in both the main
    ''' table and TBLCONTROL, so this picks the control copy. SelectSingleNode gives Nothing for a
    ''' missing column, and InnerText then throws.
    ''' </summary>
    Private Shared Function Ctl(ByVal xml As String, ByVal col As String) As String
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Return doc.SelectSingleNode("//TBLCONTROL/" & col).InnerText
    End Function

    ''' <summary>Records the change of A1 and has U2 approve it.</summary>
    Private Sub Approved(Optional ByVal newNo As String = "R900")
        Run("evOprtnTag=NC", Rcpt(newNo))
        ' Every test that starts from this helper stops here if the approval does not answer P003.
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Rcpt(newNo))(1)))
    End Sub

    <Fact>
    Public Sub InitPageTakesBranchFromEnvironment()
        ' Both BrID and OprBrID take the environment's branch, 042.
        Dim r As String() = Screen().FnInitPage(Req("evBrId=042", Rcpt()), False)
        Assert.Equal("042", Field(r(1), "BrID"))
        Assert.Equal("042", Field(r(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewChecksBranchHasDepositAccounts()
        Assert.Equal("-1", Run("evOprtnTag=N", Rcpt())(0))
        ' Branch 009 has no deposit rows, so a new fetch answers "0" with V023. This request
        ' leaves out TBLCONTROL.
        Dim r = Run("evOprtnTag=N", {New String() {"DEP_tDupCertDetl", "AcctID=", "BrID=009", "PrdID=", "ReceiptNo="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID="}})
        Assert.Equal("0", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CreateIsQueuedPendingWithHistory()
        ' Even on M02 this screen queues the create: Approved N and one history row. It also adds
        ' a pending entry under M02 whose key joins branch, product and old receipt:
        ' "001|FD|R100".
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Rcpt())
        Assert.Equal("-1", r(0))
        Assert.Equal("P006", Codes(r(1)))
        Assert.Equal("N|R900", Sql("SELECT Approved || '|' || NewReceiptNo FROM DEP_tDupCertDetl WHERE AcctID = 'A1'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM DEP_tDupCertDetl_H"))
        Assert.Equal("P", Sql("SELECT Status FROM FRW_tUnAuth WHERE MnuID = 'M02' AND ScrMVal = '001|FD|R100'"))
    End Sub

    <Fact>
    Public Sub CreateWithNewNumberInUseIsRefusedWithV703()
        ' R200 already belongs to A2, so using it as the new number is refused with V703 and
        ' nothing is written.
        Dim r = Run("evOprtnTag=NC", Rcpt("R200"))
        Assert.Equal("0", r(0))
        Assert.Equal("V703", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM DEP_tDupCertDetl"))
    End Sub

    <Fact>
    Public Sub CreateWhoseDataLayerFailsIsNotSwallowed()
        ' With the change table gone, the save must throw and must leave no queue entry behind.
        Sql("DROP TABLE DEP_tDupCertDetl")
        Assert.ThrowsAny(Of Exception)(Function() Run("evOprtnTag=NC", Rcpt()))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub SecondCreateForTheAccountIsRefusedWithE002()
        Approved()
        ' Once A1's change is approved, a second change from R900 to R901 is refused with E002,
        ' both by NC and from a draft via GC with key 1. The approved R900 stays.
        Dim r = Run("evOprtnTag=NC", Rcpt("R901", rcptNo:="R900"))
        Assert.Equal("0", r(0))
        Assert.Equal("E002", Codes(r(1)))
        Run("evOprtnTag=NF", Rcpt("R901", rcptNo:="R900"))
        Assert.Equal("0", Run("evOprtnTag=GC", Rcpt("R901", rcptNo:="R900", pk:="1"))(0))
        Assert.Equal("R900", Sql("SELECT NewReceiptNo FROM DEP_tDupCertDetl WHERE AcctID = 'A1'"))
    End Sub

    <Fact>
    Public Sub PendingEntryIsFetchedAndApproved()
        Run("evOprtnTag=NC", Rcpt())
        ' The pending entry, fetched with key 2, carries R900 and evRecModifiedStatus Y. After
        ' approval no M01 entry remains.
        Dim u = Run("evOprtnTag=U", Rcpt("", pk:="2"))
        Assert.Equal("R900", Field(u(1), "NewReceiptNo"))
        Assert.Equal("Y", Field(u(1), "evRecModifiedStatus"))
        Approved()
        Assert.Equal("Y", Sql("SELECT Approved FROM DEP_tDupCertDetl WHERE AcctID = 'A1'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth WHERE MnuID = 'M01'"))
    End Sub

    <Fact>
    Public Sub ApprovalPutsTheNewNumberOnTheDeposit()
        Approved()
        ' Approval also rewrites the deposit's own receipt: A1 moves from R100 to R900 in
        ' DEP_tDepReceipt.
        Assert.Equal("R900", Sql("SELECT ReceiptNo FROM DEP_tDepReceipt WHERE AcctID = 'A1'"))
    End Sub

    <Fact>
    Public Sub ApprovalOfAChangeThatIsGoneKeepsItsEntryWaiting()
        Run("evOprtnTag=NC", Rcpt())
        ' With the change row deleted behind its pending entry, approval answers "0" with E014.
        ' The entry stays P.
        Sql("DELETE FROM DEP_tDupCertDetl")
        Dim a = Run("evOprtnTag=A;evUsrId=U2", Rcpt())
        Assert.Equal("0", a(0))
        Assert.Equal("E014", Codes(a(1)))
        Assert.Equal("P", Sql("SELECT Status FROM FRW_tUnAuth WHERE MnuID = 'M01'"))
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnEntry()
        Run("evOprtnTag=NC", Rcpt())
        ' The maker's own approval, without evUsrId, gets P008, and the row stays unapproved.
        Assert.Equal("P008", Codes(Run("evOprtnTag=A", Rcpt())(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM DEP_tDupCertDetl WHERE AcctID = 'A1'"))
    End Sub

    <Fact>
    Public Sub RefusedApprovalAndRejectWithNothingWaitingAnswerZero()
        Run("evOprtnTag=NC", Rcpt())
        ' The maker's approval answers "0" and U2's answers "-1". After that nothing waits, so
        ' U2's reject answers "0" with E001 and the row keeps Approved Y, SendToEdit N.
        Assert.Equal("0", Run("evOprtnTag=A", Rcpt())(0))
        Assert.Equal("-1", Run("evOprtnTag=A;evUsrId=U2", Rcpt())(0))
        Dim r = Run("evOprtnTag=R;evUsrId=U2", Rcpt())
        Assert.Equal("0", r(0))
        Assert.Equal("E001", Codes(r(1)))
        Assert.Equal("Y|N", Sql("SELECT Approved || '|' || SendToEdit FROM DEP_tDupCertDetl WHERE AcctID = 'A1'"))
    End Sub

    <Fact>
    Public Sub RejectMarksRowRejected()
        Run("evOprtnTag=NC", Rcpt())
        ' Reject gives P004 and sets R on the row and on its queue entry.
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Rcpt())(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM DEP_tDupCertDetl WHERE AcctID = 'A1'"))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth WHERE MnuID = 'M01'"))
    End Sub

    <Fact>
    Public Sub ModifyFetchShowsCurrentAndNewNumber()
        Approved()
        ' After approval the record is found by its new number, R900. The control table shows
        ' NewReceiptNo R900 next to CurrentRcptNo R100, the number it replaced.
        Dim m = Run("evOprtnTag=M", Rcpt("", rcptNo:="R900"))
        Assert.Equal("-1", m(0))
        Assert.Equal("R900", Ctl(m(1), "NewReceiptNo"))
        Assert.Equal("R100", Ctl(m(1), "CurrentRcptNo"))
    End Sub

    <Fact>
    Public Sub ModifyFetchOfAccountWithoutChangeGivesV038()
        ' A2 has no recorded change, so the modify fetch answers "0" with V038.
        Dim m = Run("evOprtnTag=M", Rcpt("", "A2", "R200"))
        Assert.Equal("0", m(0))
        Assert.Equal("V038", Codes(m(1)))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesAtOnce()
        Approved()
        ' On M02 the change to R950 is written at once with P001.
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC;evMnuId=M02", Rcpt("R950"))(1)))
        Assert.Equal("R950", Sql("SELECT NewReceiptNo FROM DEP_tDupCertDetl WHERE AcctID = 'A1'"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsForApproval()
        Approved()
        ' Without a menu id the change waits: NewReceiptNo stays R900 with SendToEdit Y until U2
        ' approves, and then reads R950.
        Run("evOprtnTag=MC", Rcpt("R950"))
        Assert.Equal("R900|Y", Sql("SELECT NewReceiptNo || '|' || SendToEdit FROM DEP_tDupCertDetl WHERE AcctID = 'A1'"))
        Run("evOprtnTag=A;evUsrId=U2", Rcpt("R950"))
        Assert.Equal("R950", Sql("SELECT NewReceiptNo FROM DEP_tDupCertDetl WHERE AcctID = 'A1'"))
    End Sub

    <Fact>
    Public Sub ViewShowsNewNumberAndUnknownReceiptGivesV652()
        Approved()
        ' A view by R900 answers "-1", and a view of the unknown receipt R999 gives V652.
        Dim v = Run("evOprtnTag=V", Rcpt("", rcptNo:="R900"))
        Assert.Equal("-1", v(0))
        Assert.Equal("R900", Ctl(v(1), "NewReceiptNo"))
        Dim bad = Run("evOprtnTag=V", Rcpt("", rcptNo:="R999"))
        Assert.Equal("V652", Codes(bad(1)))
    End Sub

    <Fact>
    Public Sub ViewOfBranchWithoutDepositAccountsGivesV023()
        ' A view at branch 009, which has no deposit rows, answers "0" with V023.
        Dim r = Run("evOprtnTag=V", {New String() {"DEP_tDupCertDetl", "AcctID=A1", "BrID=009", "PrdID=FD", "ReceiptNo=R100"}, New String() {"TBLCONTROLDEF", "HDU_PK_ID="}})
        Assert.Equal("0", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub HistoryShowsEarlierVersion()
        Approved()
        ' After the direct change to R950, history with key 1 holds the earlier R900.
        Run("evOprtnTag=MC;evMnuId=M02", Rcpt("R950"))
        Dim h = Run("evOprtnTag=H", Rcpt("", pk:="1"))
        Assert.Equal("-1", h(0))
        Assert.Equal("R900", Field(h(1), "NewReceiptNo"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' NF saves R901 as draft 1, G reads it back, and GF rewrites the stored ScrXml with R902.
        ' GC then creates the change, queued with P006, and empties FRW_tDraft.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Rcpt("R901"))(1)))
        Dim g = Run("evOprtnTag=G", Rcpt("", pk:="1"))
        Assert.Equal("R901", Field(g(1), "NewReceiptNo"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Rcpt("R902", pk:="1"))(1)))
        Assert.Contains("R902", Sql("SELECT ScrXml FROM FRW_tDraft"))
        Dim gc = Run("evOprtnTag=GC", Rcpt("R902", pk:="2"))
        Assert.Equal("P006", Codes(gc(1)))
        Assert.Equal("R902", Sql("SELECT NewReceiptNo FROM DEP_tDupCertDetl WHERE AcctID = 'A1'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub CreateFromDraftOfRecordedReceiptIsRefusedWithE002()
        Run("evOprtnTag=NC", Rcpt())
        ' Once NC has recorded a change for the receipt, a create from a draft is refused with
        ' E002.
        Dim gc = Run("evOprtnTag=GC", Rcpt("R902", pk:="1"))
        Assert.Equal("0", gc(0))
        Assert.Equal("E002", Codes(gc(1)))
    End Sub

    <Fact>
    Public Sub DeleteRemovesChangeAndPendingEntry()
        Run("evOprtnTag=NC", Rcpt())
        ' Deleting a pending change answers P002 and removes both the row and its pending M01
        ' entry.
        Dim d = Run("evOprtnTag=D", Rcpt())
        Assert.Equal("P002", Codes(d(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM DEP_tDupCertDetl"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth WHERE MnuID = 'M01' AND Status = 'P'"))
    End Sub

    <Fact>
    Public Sub DeleteOfReceiptWithoutChangeAnswersZero()
        ' With no change recorded for R100, delete answers "0" with V023.
        Dim d = Run("evOprtnTag=D", Rcpt())
        Assert.Equal("0", d(0))
        Assert.Equal("V023", Codes(d(1)))
    End Sub

    <Fact>
    Public Sub GLHeadEventLooksUpTheHead()
        Dim xml As String = Req("", Rcpt())
        ' The event's fourth argument is the typed head. GL01, added by the constructor, answers
        ' "-1", and GL99 answers "0" with V023.
        Dim r As String() = Screen().FnCallFrmUIEvent(xml, "TXTGLHeadId", "TextChanged", "GL01")
        Assert.Equal("-1", r(0))
        r = Screen().FnCallFrmUIEvent(xml, "TXTGLHeadId", "TextChanged", "GL99")
        Assert.Equal("0", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ListItemsAreProductsOfTheBranch()
        ' Both seeded receipts are of product FD, yet exactly one ItemCode comes back, so the list
        ' names each product of the branch once.
        Dim xml As String = Screen().FnRtnListItem("DepProduct", Req("", Rcpt()))
        Assert.Equal("FD", Field(xml, "ItemCode"))
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(xml, "<ItemCode>").Count)
    End Sub
End Class
