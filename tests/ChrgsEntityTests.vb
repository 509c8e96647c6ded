Imports WELNONO.OM_LOANS
Imports Xunit

Public Class ChrgsEntityTests
    Inherits MasterTest

    Protected Overrides Function Screen() As Object
        Return New Om_ChrgsEntity With {.ScrXmlSchema = "LON_tCharge.xml", .ScrXmlCaption = "LON_tCharge_Caption.xml"}
    End Function

    ''' <summary>
    ''' Only the id and ChargeName travel in the charge row. The empty TBLOMTASK matches the table
    ''' set used by the asset screen tests.
    ''' </summary>
    Private Shared Function Charge(ByVal id As String, Optional ByVal name As String = "Processing fee", Optional ByVal pk As String = "") As String()()
        Return {New String() {"LON_tCharge", "ChargeId=" & id, "ChargeName=" & name},
                New String() {"TBLCONTROL", "opbrid="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}, New String() {"TBLOMTASK"}}
    End Function

    Private Sub Approved(ByVal id As String, Optional ByVal name As String = "Processing fee")
        Assert.Equal("-1", Run("evOprtnTag=NC;evMnuId=M02", Charge(id, name))(0))
    End Sub

    <Fact>
    Public Sub InitPageSetsOperatingBranch()
        Assert.Equal("042", Field(Screen().FnInitPage(Req("evBrId=042", Charge("")))(1), "opbrid"))
    End Sub

    <Fact>
    Public Sub NewGivesNextIdOfTheMenusSequence()
        Approved("1")
        ' The sequence is kept per menu. After a create on M02, New on M02 offers 2, while New
        ' with no menu still offers 1.
        Assert.Equal("2", Field(Run("evOprtnTag=N;evMnuId=M02", Charge(""))(1), "ChargeId"))
        Assert.Equal("1", Field(Run("evOprtnTag=N", Charge(""))(1), "ChargeId"))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedWithHistory()
        Assert.Equal("P020", Codes(Run("evOprtnTag=NC;evMnuId=M02", Charge("1"))(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tCharge WHERE ChargeId = '1'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tCharge_H"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsQueuedAndApprovedByAnotherUser()
        ' The queued create is shown by key 1. Approval by the maker is refused with V040, and
        ' only U2's approval gives P003 and stores it approved.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Charge("1", "Legal fee"))(1)))
        Assert.Equal("Legal fee", Field(Run("evOprtnTag=U", Charge("1", pk:="1"))(1), "ChargeName"))
        Assert.Equal("V040", Codes(Run("evOprtnTag=A", Charge("1"))(1)))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Charge("1"))(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tCharge WHERE ChargeId = '1'"))
    End Sub

    <Fact>
    Public Sub CreateWithoutNameIsRefusedWithV017()
        ' A blank name answers "1" with V017 and writes no row.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Charge("1", ""))
        Assert.Equal("1", r(0))
        Assert.Equal("V017", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tCharge"))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesAtOnce()
        Approved("1")
        Assert.Equal("Processing fee", Field(Run("evOprtnTag=M;evMnuId=M02", Charge("1", ""))(1), "ChargeName"))
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC;evMnuId=M02", Charge("1", "Service fee"))(1)))
        Assert.Equal("Service fee", Sql("SELECT ChargeName FROM LON_tCharge WHERE ChargeId = '1'"))
    End Sub

    <Fact>
    Public Sub ModifyWithoutNameIsRefused()
        Approved("1")
        ' A direct modify with a blank name answers "1" and leaves the stored name unchanged.
        Assert.Equal("1", Run("evOprtnTag=MC;evMnuId=M02", Charge("1", ""))(0))
        Assert.Equal("Processing fee", Sql("SELECT ChargeName FROM LON_tCharge WHERE ChargeId = '1'"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsThenRejectMarksRow()
        Approved("1")
        ' The queued change sets SendToEdit Y and M shows the queued name. Reject by U2 sets R and
        ' keeps the stored name.
        Run("evOprtnTag=MC", Charge("1", "Service fee"))
        Assert.Equal("Y", Sql("SELECT SendToEdit FROM LON_tCharge WHERE ChargeId = '1'"))
        Assert.Equal("Service fee", Field(Run("evOprtnTag=M", Charge("1", ""))(1), "ChargeName"))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Charge("1"))(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tCharge WHERE ChargeId = '1'"))
        Assert.Equal("Processing fee", Sql("SELECT ChargeName FROM LON_tCharge WHERE ChargeId = '1'"))
    End Sub

    <Fact>
    Public Sub ModifyOfUnknownIdIsRefusedWithV023()
        ' An unknown id on modify answers "1" with V023.
        Dim r = Run("evOprtnTag=M", Charge("9", ""))
        Assert.Equal("1", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ViewAndHistoryShowStoredVersions()
        Approved("1")
        Run("evOprtnTag=MC;evMnuId=M02", Charge("1", "Service fee"))
        ' A direct change shows at once in V, while H with key 1 returns the name from before it.
        Assert.Equal("Service fee", Field(Run("evOprtnTag=V", Charge("1", ""))(1), "ChargeName"))
        Assert.Equal("Processing fee", Field(Run("evOprtnTag=H", Charge("1", "", pk:="1"))(1), "ChargeName"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' Draft cycle as in the other master screens: NF, G and GF by key 1, then GC on M02
        ' creates the charge and empties FRW_tDraft.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Charge("1", "Draft one"))(1)))
        Assert.Equal("Draft one", Field(Run("evOprtnTag=G", Charge("", pk:="1"))(1), "ChargeName"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Charge("1", "Draft two", pk:="1"))(1)))
        Assert.Equal("-1", Run("evOprtnTag=GC;evMnuId=M02", Charge("1", "Draft two", pk:="1"))(0))
        Assert.Equal("Draft two", Sql("SELECT ChargeName FROM LON_tCharge WHERE ChargeId = '1'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub DeleteReturnsScreenAndKeepsRow()
        Approved("1")
        ' Delete on this screen hands the screen back with the id and leaves the row on file,
        ' unlike delete in AstEntTests.
        Assert.Equal("1", Field(Run("evOprtnTag=D", Charge("1"))(1), "ChargeId"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tCharge"))
    End Sub

    <Fact>
    Public Sub UIEventReturnsScreen()
        ' An onblur on ChargeName returns the screen with the submitted name.
        Dim r = Screen().FnCallFrmUIEvent(Req("", Charge("1")), "ChargeName", "onblur")
        Assert.Equal("Processing fee", Field(r(1), "ChargeName"))
    End Sub
End Class
