Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Drives the security valuation screen against each test's own SQLite database. Val builds a
''' valuation of S1 from defaults plus overrides, and Run sends it to the fetch, save or delete
''' entry point chosen by the operation tag. Run always closes the connection the screen keeps open
''' under a key of user, screen and date, so each call starts fresh. Approved queues the default
''' valuation and has U2 approve it, and most facts start from that state before they check values,
''' message codes, history and queue entries.
''' </summary>
Public Class SecurityValuationTests
    Inherits ScreenTest

    Private Shared Function Screen() As OM_SecurityValuation
        ' Only the schema file is set; these facts read no captions.
        Return New OM_SecurityValuation With {.ScrXmlSchema = "LON_tSecDetl.xml"}
    End Function

    ''' <summary>A valuation of security S1, with the values given ("Col=Value") in place of the defaults; "pk=n" sets HDU_PK_ID.</summary>
    Private Shared Function Val(ByVal ParamArray vals() As String) As String()()
        Dim row As New Dictionary(Of String, String)
        ' Defaults come first and overrides after, so each override's dictionary assignment
        ' replaces its default. For example, Val("Market_Value=650000") sends 650000 in place of
        ' 500000. Each override must contain "=", because p(1) is read.
        For Each kv As String In "Pk_ID=;BrID=001;PrdId=HL;AcctID=A1;SecID=S1;DSecID=;ValuationID=1;Market_Value=500000;Realize_Value=400000;Appraisal_Value=450000;GuideLine_Value=300000;IsParent=False;pk=".Split(";"c).Concat(vals)
            Dim p() As String = kv.Split("="c, 2)
            row(p(0)) = p(1)
        Next
        ' "pk" is not a column: it is left out of the row and sent as HDU_PK_ID instead.
        Return {New String() {"LON_tSecDetl"}.Concat(row.Where(Function(x) x.Key <> "pk").Select(Function(x) x.Key & "=" & x.Value)).ToArray(),
                New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & row("pk"), "DynTlBrChange="}}
    End Function

    Private Shared Function Run(ByVal env As String, ByVal tables()() As String) As String()
        ' As in the other screen tests, Substring(11) strips "evOprtnTag=", and a request without
        ' that tag throws here.
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req(env, tables)
        Try
            ' D goes to FnDeleteFrmDB. Single-letter fetch tags go to FnFetchFrmDB, and every
            ' other tag goes to FnSetToDB.
            If tag = "D" Then Return Screen().FnDeleteFrmDB(xml, False)
            Return If("NMUVHG".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml, False), Screen().FnSetToDB(xml, "N"))
        Finally
            ' The screen leaves its connection open (key: user, screen, date as MM-dd-yyyy); the front end's session would end it.
            Dim usr As String = If(env.Split(";"c).FirstOrDefault(Function(s) s.StartsWith("evUsrId=")), "evUsrId=U1").Substring(8)
            ' When no evUsrId is given, FirstOrDefault gives Nothing, which falls back to U1, the
            ' same default as Req. The key uses Req's default screen LS01 and its default date
            ' written as 12-15-2026, so requests must keep those defaults for the key to match.
            Call New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection(usr & "LS0112-15-2026")
        End Try
    End Function

    ''' <summary>Valuation 1, created and approved by a checker.</summary>
    Private Shared Sub Approved()
        ' Create is queued with P006, and then a different user approves with P003.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Val())(1)))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Val())(1)))
    End Sub

    <Fact>
    Public Sub InitPageAddsTheScreenFields()
        ' The init page adds Market_Value to the row and leaves it empty.
        Dim r = Screen().FnInitPage(Req("", {"LON_tSecDetl", "SecID=S1"}), False)
        Assert.Equal("-1", r(0))
        Assert.Equal("", Field(r(1), "Market_Value"))
    End Sub

    <Fact>
    Public Sub NewAfterCreateOffersNextValuationId()
        ' After valuation 1 exists, N with an empty ValuationID offers 2.
        Run("evOprtnTag=NC", Val())
        Assert.Equal("2", Field(Run("evOprtnTag=N", Val("ValuationID="))(1), "ValuationID"))
    End Sub

    <Fact>
    Public Sub NewLeavesNoTransactionThatBlocksAnotherUsersSave()
        ' This call bypasses Run, so U1's connection is not closed. U2's create must still succeed
        ' with P006.
        Assert.Equal("-1", Screen().FnFetchFrmDB(Req("evOprtnTag=N", Val("ValuationID=")), False)(0))
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC;evUsrId=U2", Val())(1)))
    End Sub

    <Fact>
    Public Sub CreateIsQueuedAndApprovalMarksApprovedWithHistory()
        ' The valuation stays N until U2 approves. Approval copies the 500000 market value to
        ' history and empties the queue.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Val())(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM LON_tSecValuation WHERE ValuationID = '1'"))
        Run("evOprtnTag=A;evUsrId=U2", Val())
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tSecValuation WHERE ValuationID = '1'"))
        Assert.Equal("500000", Sql("SELECT Market_Value FROM LON_tSecValuation_H"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ApprovalOfAValuationThatIsGoneIsNotReportedApproved()
        ' With the valuation removed under its pending entry, approval gives status "0" with E014.
        Run("evOprtnTag=NC", Val())
        Sql("DELETE FROM LON_tSecValuation")
        Dim a = Run("evOprtnTag=A;evUsrId=U2", Val())
        Assert.Equal("0", a(0))
        Assert.Equal("E014", Codes(a(1)))
    End Sub

    <Fact>
    Public Sub CreateWithoutSecurityIsRefusedWithV002()
        ' An empty SecID is refused with V002, and nothing is stored.
        Assert.Equal("V002", Codes(Run("evOprtnTag=NC", Val("SecID="))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tSecValuation"))
    End Sub

    <Fact>
    Public Sub RefusedCreateChangeAndDeleteAnswerFailure()
        Approved()
        ' After approval, three calls answer status "0": creating valuation 1 again, changing
        ' unknown valuation 9, and deleting a valuation already deleted.
        Assert.Equal("0", Run("evOprtnTag=NC", Val())(0))
        Assert.Equal("0", Run("evOprtnTag=MC;evMnuId=M02", Val("ValuationID=9"))(0))
        Run("evOprtnTag=D;evMnuId=M02", Val())
        Assert.Equal("0", Run("evOprtnTag=D;evMnuId=M02", Val())(0))
    End Sub

    <Fact>
    Public Sub ChangeOnDirectMenuIsWrittenAtOnce()
        Approved()
        ' On M02 the change is written at once and reported as Prc001.
        Dim r = Run("evOprtnTag=MC;evMnuId=M02", Val("Market_Value=650000"))
        Assert.Equal("Prc001", Codes(r(1)))
        Assert.Equal("650000", Sql("SELECT Market_Value FROM LON_tSecValuation"))
    End Sub

    <Fact>
    Public Sub ChangeOfApprovedValuationWaitsForApproval()
        Approved()
        ' On M01 the stored 500000 stays until U2 approves the 650000 change.
        Run("evOprtnTag=MC", Val("Market_Value=650000"))
        Assert.Equal("500000", Sql("SELECT Market_Value FROM LON_tSecValuation"))
        Run("evOprtnTag=A;evUsrId=U2", Val())
        Assert.Equal("650000", Sql("SELECT Market_Value FROM LON_tSecValuation"))
    End Sub

    <Fact>
    Public Sub ChangeOfPendingCreationRevisesTheEntry()
        Run("evOprtnTag=NC", Val())
        ' A change to a valuation still pending creation rewrites the queued ScrXml, so approval
        ' stores 650000.
        Run("evOprtnTag=MC", Val("Market_Value=650000"))
        Assert.Contains("650000", Sql("SELECT ScrXml FROM FRW_tUnAuth"))
        Run("evOprtnTag=A;evUsrId=U2", Val())
        Assert.Equal("650000", Sql("SELECT Market_Value FROM LON_tSecValuation"))
    End Sub

    <Fact>
    Public Sub ModifyShowsApprovedValuation()
        Approved()
        ' M returns the approved values and sets DynTlBrChange to "D|Y".
        Dim m = Run("evOprtnTag=M", Val("Market_Value="))
        Assert.Equal("500000", Field(m(1), "Market_Value"))
        Assert.Equal("D|Y", Field(m(1), "DynTlBrChange"))
    End Sub

    <Fact>
    Public Sub ModifyOfUnapprovedValuationIsRefusedWithV194()
        Run("evOprtnTag=NC", Val())
        ' A valuation not yet approved cannot be modified and is refused with V194.
        Assert.Equal("V194", Codes(Run("evOprtnTag=M", Val())(1)))
    End Sub

    <Fact>
    Public Sub PendingEntryIsFetchedByItsKey()
        Run("evOprtnTag=NC", Val("Market_Value=42"))
        ' U finds the queued entry through pk=1 and shows its market value.
        Assert.Equal("42", Field(Run("evOprtnTag=U", Val("pk=1"))(1), "Market_Value"))
    End Sub

    <Fact>
    Public Sub ViewShowsStoredValuation()
        Approved()
        Dim v = Run("evOprtnTag=V", Val("Market_Value="))
        Assert.Equal("-1", v(0))
        Assert.Equal("500000", Field(v(1), "Market_Value"))
    End Sub

    <Fact>
    Public Sub ViewOfUnknownValuationGivesV002()
        ' Valuation 9 does not exist, so the view is refused with V002.
        Assert.Equal("V002", Codes(Run("evOprtnTag=V", Val("ValuationID=9"))(1)))
    End Sub

    <Fact>
    Public Sub HistoryShowsEarlierValuation()
        Approved()
        Run("evOprtnTag=MC;evMnuId=M02", Val("Market_Value=650000"))
        ' After a direct change to 650000, H with pk 1 returns the earlier 500000.
        Assert.Equal("500000", Field(Run("evOprtnTag=H", Val("Market_Value=", "pk=1"))(1), "Market_Value"))
    End Sub

    <Fact>
    Public Sub RejectMarksValuationAndEntryRejected()
        Run("evOprtnTag=NC", Val())
        ' R by U2 gives P004 and marks both the valuation and the queue entry R.
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Val())(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tSecValuation"))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ApprovalByMakerAndRejectOfNothingWaitingAnswerFailure()
        Run("evOprtnTag=NC", Val())
        ' The maker's own approval answers "0". Once U2 has approved, there is nothing left to
        ' reject, so R also answers "0".
        Assert.Equal("0", Run("evOprtnTag=A", Val())(0))
        Run("evOprtnTag=A;evUsrId=U2", Val())
        Assert.Equal("0", Run("evOprtnTag=R;evUsrId=U2", Val())(0))
    End Sub

    <Fact>
    Public Sub DraftIsSavedAndFetched()
        ' The draft saved with NF is fetched by G with pk 1, returning its values and Pk_ID 1.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Val("Market_Value=77"))(1)))
        Dim g = Run("evOprtnTag=G", Val("Market_Value=", "pk=1"))
        Assert.Equal("77", Field(g(1), "Market_Value"))
        Assert.Equal("1", Field(g(1), "Pk_ID"))
    End Sub

    <Fact>
    Public Sub DeleteOnDirectMenuRemovesValuation()
        Approved()
        ' On M02 an approved valuation is deleted at once with P002.
        Assert.Equal("P002", Codes(Run("evOprtnTag=D;evMnuId=M02", Val())(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tSecValuation"))
    End Sub

    <Fact>
    Public Sub ParentSecurityDisablesTopLevel()
        ' Clicking IsParent with True sets evTASKNAME to "TopLevel D".
        Dim r = Screen().FnCallFrmUIEvent(Req("", Val("IsParent=True")), "IsParent", "onclick", False)
        Assert.Equal("TopLevel D", Field(r(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItemsAreApprovedValuations()
        Approved()
        ' The approved valuation is listed with S1 as ItemDesc.
        Assert.Equal("S1", Field(Screen().FnRtnListItem("SecValuation", Req("", Val())), "ItemDesc"))
    End Sub

    <Fact>
    Public Sub SecurityIdIsShownThenIssued()
        ' FnGenerateSecID only shows the next ID, FnSetSecID issues it, and so the next read gives
        ' 2.
        Assert.Equal("1", Screen().FnGenerateSecID(Nothing, "SECID"))
        Assert.Equal("1", Screen().FnSetSecID(Nothing, "SECID"))
        Assert.Equal("2", Screen().FnGenerateSecID(Nothing, "SECID"))
    End Sub
End Class
