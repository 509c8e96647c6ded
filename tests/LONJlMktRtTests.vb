Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Tests of the market-rate screen, where a rate is keyed by product JL1 and business date
''' 15/12/2026. A date may hold one rate, either stored or waiting in the queue.
''' </summary>
Public Class LONJlMktRtTests
    Inherits MasterTest

    ''' <summary>
    ''' Each call builds a new screen bound to LON_tJLRate's schema and caption files.
    ''' </summary>
    Protected Overrides Function Screen() As Object
        Return New OM_LONJlMktRt With {.ScrXmlSchema = "LON_tJLRate.xml", .ScrXmlCaption = "LON_tJLRate_Caption.xml"}
    End Function

    ''' <summary>
    ''' The product and business date are fixed, so every row and queue entry in these tests shares
    ''' one key. The control row sends BusnsDate blank for init to fill, and parent is passed as
    ''' IsParent for the onclick test.
    ''' </summary>
    Private Shared Function Rate(Optional ByVal value As String = "5200", Optional ByVal pk As String = "", Optional ByVal parent As String = "false") As String()()
        Return {New String() {"LON_tJLRate", "PrdID=JL1", "BusnsDt=15/12/2026", "JLMrktRate=" & value, "IgnoreRate=N", "IsParent=" & parent},
                New String() {"TBLCONTROL", "OprBrID=", "BusnsDate="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    ''' <summary>
    ''' Stores a rate through M02 and requires P020.
    ''' </summary>
    Private Sub Approved(Optional ByVal value As String = "5200")
        Assert.Equal("P020", Codes(Run("evOprtnTag=NC;evMnuId=M02", Rate(value))(1)))
    End Sub

    <Fact>
    Public Sub InitPageSetsBranchAndBusinessDate()
        ' Init fills the branch from evBrId and returns 15/12/2026 as the business date, the same
        ' date the rows use.
        Dim r = Screen().FnInitPage(Req("evBrId=042", Rate()))
        Assert.Equal("042", Field(r(1), "OprBrID"))
        Assert.Equal("15/12/2026", Field(r(1), "BusnsDate"))
    End Sub

    <Fact>
    Public Sub NewPassesForDateWithoutRate()
        ' No rate exists yet for the date, so New passes with -1.
        Assert.Equal("-1", Run("evOprtnTag=N", Rate())(0))
    End Sub

    <Fact>
    Public Sub NewForDateWithRateIsRefusedWithV034()
        ' Once the date holds a rate, New is refused with V034.
        Approved()
        Assert.Equal("V034", Codes(Run("evOprtnTag=N", Rate())(1)))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedWithHistory()
        Approved()
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tJLRate WHERE PrdID = 'JL1'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tJLRate_H"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsQueuedAndApprovedByAnotherUser()
        ' The queue entry is keyed as date|product in ScrMVal. After U2 approves, no entry with
        ' Status P remains.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Rate())(1)))
        Assert.Equal("15/12/2026|JL1", Sql("SELECT ScrMVal FROM FRW_tUnAuth"))
        Assert.Equal("5200", Field(Run("evOprtnTag=U", Rate("", "1"))(1), "JLMrktRate"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Rate())(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tJLRate WHERE PrdID = 'JL1'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth WHERE Status = 'P'"))
    End Sub

    <Fact>
    Public Sub SecondCreateOfDateIsRefusedAndNotQueued()
        ' While the first create still waits, a second create for the same date answers status 0
        ' with E002 and adds no second queue entry.
        Run("evOprtnTag=NC", Rate())
        Dim r = Run("evOprtnTag=NC", Rate("5300"))
        Assert.Equal("0", r(0))
        Assert.Equal("E002", Codes(r(1)))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesAtOnce()
        Approved()
        ' The fetch returns the stored 5200 despite the blank value sent, and the M02 confirm
        ' overwrites it with 5300.
        Assert.Equal("5200", Field(Run("evOprtnTag=M;evMnuId=M02", Rate(""))(1), "JLMrktRate"))
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC;evMnuId=M02", Rate("5300"))(1)))
        Assert.Equal("5300", Sql("SELECT JLMrktRate FROM LON_tJLRate"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsThenRejectMarksRate()
        Approved()
        ' The queued 5300 leaves the stored 5200 alone until a decision, but the modify fetch
        ' already shows 5300. Rejection marks SendToEdit R.
        Run("evOprtnTag=MC", Rate("5300"))
        Assert.Equal("5200", Sql("SELECT JLMrktRate FROM LON_tJLRate"))
        Assert.Equal("5300", Field(Run("evOprtnTag=M", Rate(""))(1), "JLMrktRate"))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Rate())(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tJLRate"))
    End Sub

    <Fact>
    Public Sub ApprovalWritesTheQueuedRateNotTheCheckersRequest()
        Approved()
        ' The approving request sends the default 5200, yet the table ends at 5300: approval
        ' applies the queued values, not those in the checker's request.
        Run("evOprtnTag=MC", Rate("5300"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Rate())(1)))
        Assert.Equal("5300", Sql("SELECT JLMrktRate FROM LON_tJLRate"))
    End Sub

    <Fact>
    Public Sub RejectWithNothingWaitingLeavesRateAndAnswersFailure()
        ' With nothing queued, the rejection answers status 0 and SendToEdit stays N.
        Approved()
        Assert.Equal("0", Run("evOprtnTag=R;evUsrId=U2", Rate())(0))
        Assert.Equal("N", Sql("SELECT SendToEdit FROM LON_tJLRate"))
    End Sub

    <Fact>
    Public Sub ModifyOfDateWithoutRateIsRefusedWithV035()
        ' A date without a rate cannot be fetched for modify and answers V035.
        Assert.Equal("V035", Codes(Run("evOprtnTag=M", Rate(""))(1)))
    End Sub

    <Fact>
    Public Sub ModifyConfirmOfDateWithoutRateIsNotQueued()
        ' The confirm fails with status 0 and queues nothing.
        Assert.Equal("0", Run("evOprtnTag=MC", Rate("5300"))(0))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ViewAndHistoryShowStoredVersions()
        Approved()
        ' View shows the current 5300, and history entry 1 keeps the 5200 from the first create.
        Run("evOprtnTag=MC;evMnuId=M02", Rate("5300"))
        Assert.Equal("5300", Field(Run("evOprtnTag=V", Rate(""))(1), "JLMrktRate"))
        Assert.Equal("5200", Field(Run("evOprtnTag=H", Rate("", "1"))(1), "JLMrktRate"))
    End Sub

    <Fact>
    Public Sub ViewOfDateWithoutRateGivesP019()
        ' Viewing a date that has no rate answers status 0 with P019.
        Dim v = Run("evOprtnTag=V", Rate(""))
        Assert.Equal("0", v(0))
        Assert.Equal("P019", Codes(v(1)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' Draft flow: saved at 5100, fetched by pk 1, updated to 5150, then created through M02
        ' with P020. The stored rate is 5150 and FRW_tDraft ends empty.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Rate("5100"))(1)))
        Assert.Equal("5100", Field(Run("evOprtnTag=G", Rate("", "1"))(1), "JLMrktRate"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Rate("5150", "1"))(1)))
        Assert.Equal("P020", Codes(Run("evOprtnTag=GC;evMnuId=M02", Rate("5150", "1"))(1)))
        Assert.Equal("5150", Sql("SELECT JLMrktRate FROM LON_tJLRate"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub ParentEventTogglesTopLevelTask()
        ' The task name follows the IsParent flag: "TopLevel D", with its space, when it is true,
        ' and TopLevelEn when it is false.
        Assert.Equal("TopLevel D", Field(Screen().FnCallFrmUIEvent(Req("", Rate(parent:="true")), "IsParent", "onclick")(1), "evTASKNAME"))
        Assert.Equal("TopLevelEn", Field(Screen().FnCallFrmUIEvent(Req("", Rate()), "IsParent", "onclick")(1), "evTASKNAME"))
    End Sub
End Class
