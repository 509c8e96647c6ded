Imports WELNONO.OM_LOANS
Imports Xunit

Public Class AstEntTests
    Inherits MasterTest

    ''' <summary>
    ''' Each call gives a new screen with the asset class schema and caption files.
    ''' </summary>
    Protected Overrides Function Screen() As Object
        Return New Om_AstEnt With {.ScrXmlSchema = "LON_tAssetClass.xml", .ScrXmlCaption = "LON_tAssetClass_Caption.xml"}
    End Function

    ''' <summary>
    ''' Four tables in a fixed order: the asset row with bounds 10 and 40, TBLCONTROL, TBLCONTROLDEF
    ''' holding the key, and an empty TBLOMTASK. The "NotSwallowed" tests drop one of them by index
    ''' (3 for the task table, 2 for TBLCONTROLDEF), so reordering this array changes what they
    ''' test.
    ''' </summary>
    Private Shared Function Asset(ByVal code As String, Optional ByVal desc As String = "Standard", Optional ByVal chk As String = "Y", Optional ByVal pk As String = "") As String()()
        Return {New String() {"LON_tAssetClass", "AssetCode=" & code, "AssetDesc=" & desc, "SecAmtChk=" & chk, "SecPercentLBound=10", "SecPercentUBound=40"},
                New String() {"TBLCONTROL", "opbrid="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}, New String() {"TBLOMTASK"}}
    End Function

    Private Sub Approved(ByVal code As String, Optional ByVal desc As String = "Standard")
        ' A create on M02 with status "-1" leaves the code stored and approved, ready for the
        ' modify, delete and duplicate tests.
        Assert.Equal("-1", Run("evOprtnTag=NC;evMnuId=M02", Asset(code, desc))(0))
    End Sub

    <Fact>
    Public Sub InitPageSetsBranchAndClearsBoundsWithoutSecurityCheck()
        ' With SecAmtChk "N", init is expected to zero the upper bound, although 40 was sent, and
        ' to name task TSK_DSB.
        Dim r = Screen().FnInitPage(Req("evBrId=042", Asset("", chk:="N")))
        Assert.Equal("042", Field(r(1), "opbrid"))
        Assert.Equal("0", Field(r(1), "SecPercentUBound"))
        Assert.Equal("TSK_DSB", Field(r(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub NewGivesNextCode()
        Approved("1")
        ' After code 1 is stored, New with a blank code should offer 2.
        Assert.Equal("2", Field(Run("evOprtnTag=N", Asset(""))(1), "AssetCode"))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedWithHistory()
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Asset("1"))
        Assert.Equal("P020", Codes(r(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tAssetClass WHERE AssetCode = '1'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tAssetClass_H"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsQueuedAndApprovedByAnotherUser()
        ' A queued create stays unapproved. U with key 1 shows the pending description, and
        ' approval by U2 gives P003 and leaves no entry with Status P.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Asset("1", "Doubtful"))(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM LON_tAssetClass WHERE AssetCode = '1'"))
        Dim u = Run("evOprtnTag=U", Asset("1", pk:="1"))
        Assert.Equal("Doubtful", Field(u(1), "AssetDesc"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Asset("1"))(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tAssetClass WHERE AssetCode = '1'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth WHERE Status = 'P'"))
    End Sub

    <Fact>
    Public Sub CreateWithoutDescriptionIsRefusedWithV017()
        ' A blank description fails with V017 before anything is written, so the table stays
        ' empty.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Asset("1", ""))
        Assert.Equal("V017", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tAssetClass"))
    End Sub

    <Fact>
    Public Sub CreateOfExistingCodeIsRefusedWithV002()
        Approved("1")
        ' Creating a code that is already on file fails with V002.
        Assert.Equal("V002", Codes(Run("evOprtnTag=NC;evMnuId=M02", Asset("1", "Other"))(1)))
    End Sub

    <Fact>
    Public Sub CreateWhenShownCodeWasIssuedSavesNextCodeWithP010()
        ' Code 5 is issued by the first create. Deleting the row lets the duplicate check pass,
        ' but the issued code cannot be reused, so the create is expected to save under 6 and
        ' report "P010,P020" in that order.
        Approved("5")
        Sql("DELETE FROM LON_tAssetClass")
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Asset("5", "Loss"))
        Assert.Equal("P010,P020", Codes(r(1)))
        Assert.Equal("Loss", Sql("SELECT AssetDesc FROM LON_tAssetClass WHERE AssetCode = '6'"))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesAtOnce()
        Approved("1")
        ' The description is sent blank, so the modify fetch must read the stored one.
        Assert.Equal("Standard", Field(Run("evOprtnTag=M;evMnuId=M02", Asset("1", ""))(1), "AssetDesc"))
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC;evMnuId=M02", Asset("1", "Sub-standard"))(1)))
        Assert.Equal("Sub-standard", Sql("SELECT AssetDesc FROM LON_tAssetClass WHERE AssetCode = '1'"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsThenRejectMarksRow()
        Approved("1")
        ' A queued change leaves the stored description as it was, while M shows the queued one.
        ' Rejecting it by U2 marks the row with SendToEdit R.
        Run("evOprtnTag=MC", Asset("1", "Sub-standard"))
        Assert.Equal("Standard", Sql("SELECT AssetDesc FROM LON_tAssetClass WHERE AssetCode = '1'"))
        Assert.Equal("Sub-standard", Field(Run("evOprtnTag=M", Asset("1", ""))(1), "AssetDesc"))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Asset("1"))(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tAssetClass WHERE AssetCode = '1'"))
    End Sub

    <Fact>
    Public Sub RefusedChangeApprovalAndRejectDoNotAnswerSuccess()
        Approved("1")
        ' None of these may answer "-1". A direct change with a blank description answers "1".
        ' Approval without a second user answers "0", and so does rejecting code 2, which has
        ' nothing pending.
        Assert.Equal("1", Run("evOprtnTag=MC;evMnuId=M02", Asset("1", ""))(0))
        Run("evOprtnTag=MC", Asset("1", "Sub-standard"))
        Assert.Equal("0", Run("evOprtnTag=A", Asset("1"))(0))
        Assert.Equal("0", Run("evOprtnTag=R;evUsrId=U2", Asset("2"))(0))
    End Sub

    <Fact>
    Public Sub ModifyOfUnknownCodeIsRefusedWithV002()
        ' An unknown code on modify gives V002 on this screen, while ChrgsEntityTests expects V023
        ' for the same case.
        Assert.Equal("V002", Codes(Run("evOprtnTag=M", Asset("9", ""))(1)))
    End Sub

    <Fact>
    Public Sub ViewAndHistoryShowStoredVersions()
        Approved("1")
        Run("evOprtnTag=MC;evMnuId=M02", Asset("1", "Sub-standard"))
        ' A direct change updates the row at once, while H with key 1 still returns the
        ' description from before the change.
        Assert.Equal("Sub-standard", Field(Run("evOprtnTag=V", Asset("1", ""))(1), "AssetDesc"))
        Assert.Equal("Standard", Field(Run("evOprtnTag=H", Asset("1", "", pk:="1"))(1), "AssetDesc"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' Draft cycle: NF saves, G reads by key 1, GF rewrites, and GC on M02 creates the asset
        ' and leaves FRW_tDraft empty.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Asset("1", "Draft one"))(1)))
        Assert.Equal("Draft one", Field(Run("evOprtnTag=G", Asset("", pk:="1"))(1), "AssetDesc"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Asset("1", "Draft two", pk:="1"))(1)))
        Assert.Equal("-1", Run("evOprtnTag=GC;evMnuId=M02", Asset("1", "Draft two", pk:="1"))(0))
        Assert.Equal("Draft two", Sql("SELECT AssetDesc FROM LON_tAssetClass WHERE AssetCode = '1'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub CreateWithoutTaskTableIsNotSwallowed()
        Dim t = Asset("1")
        ' Without TBLOMTASK the create is expected to throw rather than return an error status,
        ' and no asset row may be left behind.
        Assert.ThrowsAny(Of Exception)(Function() Run("evOprtnTag=NC;evMnuId=M02", {t(0), t(1), t(2)}))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tAssetClass"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesRow()
        Approved("1")
        Run("evOprtnTag=D", Asset("1"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tAssetClass"))
    End Sub

    <Fact>
    Public Sub DeleteAnswersItsOwnResult()
        Approved("1")
        ' The first delete answers "-1". A second delete of the same code finds nothing and
        ' answers "0".
        Assert.Equal("-1", Run("evOprtnTag=D", Asset("1"))(0))
        Assert.Equal("0", Run("evOprtnTag=D", Asset("1"))(0))
    End Sub

    <Fact>
    Public Sub DeleteOfAssetNoLongerOnFileTellsV023()
        Approved("1")
        Run("evOprtnTag=D", Asset("1"))
        ' The repeated delete names V023 as its reason.
        Assert.Equal("V023", Codes(Run("evOprtnTag=D", Asset("1"))(1)))
    End Sub

    <Fact>
    Public Sub DeleteWithoutControlTableIsNotSwallowed()
        Approved("1")
        Dim t = Asset("1")
        ' TBLCONTROLDEF (index 2) is left out, so the delete must throw and the stored row must
        ' survive.
        Assert.ThrowsAny(Of Exception)(Function() Run("evOprtnTag=D", {t(0), t(1), t(3)}))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tAssetClass"))
    End Sub

    <Fact>
    Public Sub DeleteMessageTellsOfTheDelete()
        Approved("1")
        Assert.Contains("deleted", Field(Run("evOprtnTag=D", Asset("1"))(1), "TEXT"))
    End Sub

    <Fact>
    Public Sub SecurityCheckEventTogglesBoundsTask()
        ' Changing SecAmtChk to "Y" enables the bounds task (TSK_ENB). "N" disables it and zeroes
        ' the lower bound that was sent as 10.
        Assert.Equal("TSK_ENB", Field(Screen().FnCallFrmUIEvent(Req("", Asset("1")), "SecAmtChk", "onchange")(1), "evTASKNAME"))
        Dim r = Screen().FnCallFrmUIEvent(Req("", Asset("1", chk:="N")), "SecAmtChk", "onchange")
        Assert.Equal("TSK_DSB", Field(r(1), "evTASKNAME"))
        Assert.Equal("0", Field(r(1), "SecPercentLBound"))
    End Sub
End Class
