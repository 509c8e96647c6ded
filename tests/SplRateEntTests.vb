Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Drives the special rate master screen through the MasterTest base against each test's own SQLite
''' database. Rate builds the request tables, and Approved seeds rows through menu M02, which
''' approves at once. Default menu M01 queues creates and changes until U2 approves or rejects them.
''' Facts check the returned status, message codes and fields, and the stored rows and history,
''' including refusals, drafts and the high-level name.
''' </summary>
Public Class SplRateEntTests
    Inherits MasterTest

    ''' <summary>
    ''' This returns As Object so that the MasterTest base can drive it.
    ''' </summary>
    Protected Overrides Function Screen() As Object
        Return New OM_SplRateEnt With {.ScrXmlSchema = "SAM_tSplRateMst.xml", .ScrXmlCaption = "SAM_tSplRateMst_Caption.xml"}
    End Function

    ''' <summary>
    ''' Unlike the other masters, this screen's TBLCONTROL field is the lower-case opbrid; HDU_PK_ID
    ''' carries the pending or draft key.
    ''' </summary>
    Private Shared Function Rate(ByVal id As String, Optional ByVal name As String = "Staff rate", Optional ByVal high As String = "", Optional ByVal pk As String = "") As String()()
        Return {New String() {"SAM_tSplRateMst", "SplRateID=" & id, "SplRateName=" & name, "HighLevel=" & high, "DHighLevel="},
                New String() {"TBLCONTROL", "opbrid="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Private Sub Approved(ByVal id As String, Optional ByVal name As String = "Staff rate", Optional ByVal high As String = "")
        ' Status "-1" confirms that the seeded rate was stored and approved.
        Assert.Equal("-1", Run("evOprtnTag=NC;evMnuId=M02", Rate(id, name, high))(0))
    End Sub

    <Fact>
    Public Sub InitPageSetsOperatingBranch()
        ' opbrid is filled from evBrId, 042 here.
        Assert.Equal("042", Field(Screen().FnInitPage(Req("evBrId=042", Rate("")))(1), "opbrid"))
    End Sub

    <Fact>
    Public Sub NewGivesNextIdAndTopRateAsHighLevel()
        Approved("1", "All special rates")
        ' After rate 1 exists, N offers 2 and suggests 1 as the high level.
        Dim r = Run("evOprtnTag=N", Rate(""))
        Assert.Equal("2", Field(r(1), "SplRateID"))
        Assert.Equal("1", Field(r(1), "HighLevel"))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedWithHistory()
        ' On M02, P020 reports the approval, and one history row is written.
        Assert.Equal("P020", Codes(Run("evOprtnTag=NC;evMnuId=M02", Rate("1"))(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM SAM_tSplRateMst WHERE SplRateID = '1'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM SAM_tSplRateMst_H"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsQueuedAndApprovedByAnotherUser()
        ' On M01 the create waits with P006 and U shows the queued name. Approval by U2, sent here
        ' without pk, gives P003.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Rate("1", "Senior citizen"))(1)))
        Assert.Equal("Senior citizen", Field(Run("evOprtnTag=U", Rate("1", pk:="1"))(1), "SplRateName"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Rate("1"))(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM SAM_tSplRateMst WHERE SplRateID = '1'"))
    End Sub

    <Fact>
    Public Sub CreateWithoutNameIsRefusedWithV017()
        ' An empty name gives V017, and no row is written.
        Assert.Equal("V017", Codes(Run("evOprtnTag=NC;evMnuId=M02", Rate("1", ""))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM SAM_tSplRateMst"))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesAtOnce()
        Approved("1")
        ' M on M02 shows the stored name, and MC writes the new one at once with P001.
        Assert.Equal("Staff rate", Field(Run("evOprtnTag=M;evMnuId=M02", Rate("1", ""))(1), "SplRateName"))
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC;evMnuId=M02", Rate("1", "Employee rate"))(1)))
        Assert.Equal("Employee rate", Sql("SELECT SplRateName FROM SAM_tSplRateMst WHERE SplRateID = '1'"))
    End Sub

    <Fact>
    Public Sub ModifyWithoutNameIsRefusedWithV017()
        Approved("1")
        ' A change that blanks the name is refused with status "1" and V017, and the stored name
        ' stays.
        Dim r = Run("evOprtnTag=MC;evMnuId=M02", Rate("1", ""))
        Assert.Equal("1", r(0))
        Assert.Equal("V017", Codes(r(1)))
        Assert.Equal("Staff rate", Sql("SELECT SplRateName FROM SAM_tSplRateMst WHERE SplRateID = '1'"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsThenRejectMarksRow()
        Approved("1")
        ' The change waits on M01 while M shows it. R by U2 gives P004, marks SendToEdit R, and
        ' keeps the old name.
        Run("evOprtnTag=MC", Rate("1", "Employee rate"))
        Assert.Equal("Employee rate", Field(Run("evOprtnTag=M", Rate("1", ""))(1), "SplRateName"))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Rate("1"))(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM SAM_tSplRateMst WHERE SplRateID = '1'"))
        Assert.Equal("Staff rate", Sql("SELECT SplRateName FROM SAM_tSplRateMst WHERE SplRateID = '1'"))
    End Sub

    <Fact>
    Public Sub ViewShowsHighLevelNameAndHistoryEarlierVersion()
        Approved("1", "All special rates")
        ' Rate 2 under 1 is changed directly. V shows the new name with its parent's name, and H
        ' with pk 2 returns the earlier name.
        Approved("2", "Staff rate", "1")
        Run("evOprtnTag=MC;evMnuId=M02", Rate("2", "Employee rate", "1"))
        Dim v = Run("evOprtnTag=V", Rate("2", ""))
        Assert.Equal("Employee rate", Field(v(1), "SplRateName"))
        Assert.Equal("All special rates", Field(v(1), "DHighLevel"))
        Assert.Equal("Staff rate", Field(Run("evOprtnTag=H", Rate("2", "", pk:="2"))(1), "SplRateName"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' NF saves draft 1, G fetches it, GF updates it, and GC on M02 creates the rate and
        ' removes the draft.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Rate("1", "Draft one"))(1)))
        Assert.Equal("Draft one", Field(Run("evOprtnTag=G", Rate("", pk:="1"))(1), "SplRateName"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Rate("1", "Draft two", pk:="1"))(1)))
        Assert.Equal("-1", Run("evOprtnTag=GC;evMnuId=M02", Rate("1", "Draft two", pk:="1"))(0))
        Assert.Equal("Draft two", Sql("SELECT SplRateName FROM SAM_tSplRateMst WHERE SplRateID = '1'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub UIEventReturnsScreen()
        ' An onblur on SplRateName returns the screen with the name it was sent.
        Assert.Equal("Staff rate", Field(Screen().FnCallFrmUIEvent(Req("", Rate("1")), "SplRateName", "onblur")(1), "SplRateName"))
    End Sub
End Class
