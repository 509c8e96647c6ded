Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Tests of the inspection-head master screen. Whether evMnuId=M02 is in the environment decides
''' the path: with it, a create or change is written approved at once; without it, a create answers
''' P006 and waits for a second user.
''' </summary>
Public Class InsMstTests
    Inherits MasterTest

    ''' <summary>
    ''' Each call builds a new screen object bound to the head table's schema and caption files, so
    ''' no test shares screen state with another call.
    ''' </summary>
    Protected Overrides Function Screen() As Object
        Return New OM_InsMst With {.ScrXmlSchema = "LON_tInsHead.xml", .ScrXmlCaption = "LON_tInsHead_Caption.xml"}
    End Function

    ''' <summary>
    ''' Builds a request of three tables: the head row, a control row whose blank OprBrID is filled
    ''' from the environment, and a control-def row whose HDU_PK_ID carries the draft, queue or
    ''' history key. LowLevel is derived from top: Head("2", "Site visit", "1") sends TopLvl=1 and
    ''' LowLevel=Y, while Head("1") sends LowLevel=N. DHighLevel is sent blank so that view has to
    ''' fill it.
    ''' </summary>
    Private Shared Function Head(ByVal code As String, Optional ByVal catg As String = "Site visit", Optional ByVal top As String = "", Optional ByVal pk As String = "") As String()()
        Return {New String() {"LON_tInsHead", "InsCode=" & code, "InsCatg=" & catg, "TopLvl=" & top, "DHighLevel=", "LowLevel=" & If(top = "", "N", "Y")},
                New String() {"TBLCONTROL", "OprBrID="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    ''' <summary>Head 1 (the top, which may not be edited) and head 2 under it, approved.</summary>
    Private Sub TwoHeads()
        ' Head 1 is sent with no parent, so it becomes the top head; -1 in element 0 is the
        ' success flag these tests expect.
        Assert.Equal("-1", Run("evOprtnTag=NC;evMnuId=M02", Head("1", "All inspections"))(0))
        Assert.Equal("-1", Run("evOprtnTag=NC;evMnuId=M02", Head("2", "Site visit", "1"))(0))
    End Sub

    <Fact>
    Public Sub InitPageSetsOperatingBranch()
        ' A blank code is enough for init; the branch comes from evBrId in the environment, not
        ' from the blank OprBrID in the request.
        Assert.Equal("042", Field(Screen().FnInitPage(Req("evBrId=042", Head("")))(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewGivesNextCodeAndTopHead()
        ' With heads 1 and 2 on file, New proposes code 3 and fills TopLvl with 1, the head that
        ' has no parent.
        TwoHeads()
        Dim r = Run("evOprtnTag=N", Head(""))
        Assert.Equal("3", Field(r(1), "InsCode"))
        Assert.Equal("1", Field(r(1), "TopLvl"))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedWithHistory()
        ' On M02 the create answers P020, stores the row with Approved=Y and adds one row to
        ' LON_tInsHead_H.
        Assert.Equal("P020", Codes(Run("evOprtnTag=NC;evMnuId=M02", Head("1"))(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tInsHead WHERE InsCode = '1'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tInsHead_H"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsQueuedAndApprovedByAnotherUser()
        ' The create is queued, U with pk 1 reads the queued category back, and a different user,
        ' U2, then approves it with P003.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Head("1", "Stock audit"))(1)))
        Assert.Equal("Stock audit", Field(Run("evOprtnTag=U", Head("1", pk:="1"))(1), "InsCatg"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Head("1"))(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tInsHead WHERE InsCode = '1'"))
    End Sub

    <Fact>
    Public Sub CreateWithoutCategoryIsRefusedWithV017()
        ' A blank category is refused with V017 and leaves the table empty.
        Assert.Equal("V017", Codes(Run("evOprtnTag=NC;evMnuId=M02", Head("1", ""))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tInsHead"))
    End Sub

    <Fact>
    Public Sub TopHeadCannotBeModified()
        TwoHeads()
        ' The top head is refused on fetch with status 1 and V002, the same answer an unknown code
        ' gets further down.
        Dim r = Run("evOprtnTag=M", Head("1", ""))
        Assert.Equal("1", r(0))
        Assert.Equal("V002", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesAtOnce()
        TwoHeads()
        ' The fetch ignores the blank category that is sent and returns the stored one; the
        ' confirm then writes Stock audit straight to the table.
        Assert.Equal("Site visit", Field(Run("evOprtnTag=M;evMnuId=M02", Head("2", ""))(1), "InsCatg"))
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC;evMnuId=M02", Head("2", "Stock audit", "1"))(1)))
        Assert.Equal("Stock audit", Sql("SELECT InsCatg FROM LON_tInsHead WHERE InsCode = '2'"))
    End Sub

    <Fact>
    Public Sub ModifyOfUnknownHeadIsRefused()
        Dim r = Run("evOprtnTag=MC;evMnuId=M02", Head("9", "Stock audit", "1"))
        Assert.Equal("1", r(0))
        Assert.Equal("V002", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsThenRejectMarksRow()
        TwoHeads()
        ' Without M02 the change waits. A later fetch shows the pending value, and U2's rejection
        ' sets SendToEdit to R while the stored category stays Site visit.
        Run("evOprtnTag=MC", Head("2", "Stock audit", "1"))
        Assert.Equal("Stock audit", Field(Run("evOprtnTag=M", Head("2", ""))(1), "InsCatg"))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Head("2"))(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tInsHead WHERE InsCode = '2'"))
        Assert.Equal("Site visit", Sql("SELECT InsCatg FROM LON_tInsHead WHERE InsCode = '2'"))
    End Sub

    <Fact>
    Public Sub ViewShowsTopHeadNameAndHistoryEarlierVersion()
        TwoHeads()
        Run("evOprtnTag=MC;evMnuId=M02", Head("2", "Stock audit", "1"))
        ' View returns the changed category plus the parent's category in DHighLevel; history
        ' entry 2 still returns the category from before the change.
        Dim v = Run("evOprtnTag=V", Head("2", ""))
        Assert.Equal("Stock audit", Field(v(1), "InsCatg"))
        Assert.Equal("All inspections", Field(v(1), "DHighLevel"))
        Assert.Equal("Site visit", Field(Run("evOprtnTag=H", Head("2", "", pk:="2"))(1), "InsCatg"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' Draft flow: NF saves (P005), G fetches by pk 1, GF updates (P005), and GC on M02 creates
        ' the head from the draft, after which FRW_tDraft is empty.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Head("1", "Draft one"))(1)))
        Assert.Equal("Draft one", Field(Run("evOprtnTag=G", Head("", pk:="1"))(1), "InsCatg"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Head("1", "Draft two", pk:="1"))(1)))
        Assert.Equal("-1", Run("evOprtnTag=GC;evMnuId=M02", Head("1", "Draft two", pk:="1"))(0))
        Assert.Equal("Draft two", Sql("SELECT InsCatg FROM LON_tInsHead WHERE InsCode = '1'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub LowLevelEventTogglesHighLevelTask()
        ' The onchange of LowLevel answers a task name: HighLevelEn when a top head is set, and
        ' HighLevelDis when TopLvl is blank.
        Assert.Equal("HighLevelEn", Field(Screen().FnCallFrmUIEvent(Req("", Head("2", top:="1")), "LowLevel", "onchange")(1), "evTASKNAME"))
        Assert.Equal("HighLevelDis", Field(Screen().FnCallFrmUIEvent(Req("", Head("2")), "LowLevel", "onchange")(1), "evTASKNAME"))
    End Sub
End Class
