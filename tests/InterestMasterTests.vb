Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Tests of the interest master screen through the MasterTest helpers. M02 writes a code approved
''' at once; without it, creates and changes wait for approval by a different user.
''' </summary>
Public Class InterestMasterTests
    Inherits MasterTest

    ''' <summary>
    ''' Each call builds a new screen bound to LON_tInterestMst's schema and caption files.
    ''' </summary>
    Protected Overrides Function Screen() As Object
        Return New OM_InterestMaster With {.ScrXmlSchema = "LON_tInterestMst.xml", .ScrXmlCaption = "LON_tInterestMst_Caption.xml"}
    End Function

    ''' <summary>
    ''' Pk_ID and HDU_PK_ID both carry pk, so draft fetch and history can find their row. DCODE is
    ''' sent as x so that the New test can see it cleared.
    ''' </summary>
    Private Shared Function Int(ByVal code As String, Optional ByVal descr As String = "Base rate", Optional ByVal pk As String = "") As String()()
        Return {New String() {"LON_tInterestMst", "CODE=" & code, "DESCR=" & descr, "DCODE=x", "Pk_ID=" & pk},
                New String() {"TBLCONTROL", "OprBrID="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    ''' <summary>
    ''' Creates an approved code through M02; it checks only the success flag in element 0.
    ''' </summary>
    Private Sub Approved(ByVal code As String, Optional ByVal descr As String = "Base rate")
        Assert.Equal("-1", Run("evOprtnTag=NC;evMnuId=M02", Int(code, descr))(0))
    End Sub

    <Fact>
    Public Sub InitPageSetsOperatingBranch()
        ' The branch is taken from evBrId, not from the blank OprBrID in the request.
        Assert.Equal("042", Field(Screen().FnInitPage(Req("evBrId=042", Int("")))(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewChecksCodeAndBlanksItsName()
        ' A free code passes New with -1, and DCODE comes back empty although x was sent.
        Dim r = Run("evOprtnTag=N", Int("BR"))
        Assert.Equal("-1", r(0))
        Assert.Equal("", Field(r(1), "DCODE"))
    End Sub

    <Fact>
    Public Sub NewWithTakenCodeIsRefusedWithV002()
        Approved("BR")
        ' Once BR is on file, New answers status 0 with V002.
        Dim r = Run("evOprtnTag=N", Int("BR"))
        Assert.Equal("0", r(0))
        Assert.Equal("V002", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedWithHistory()
        ' On M02 the create answers P020, stores the row as Approved=Y and writes one history row.
        Assert.Equal("P020", Codes(Run("evOprtnTag=NC;evMnuId=M02", Int("BR"))(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tInterestMst WHERE CODE = 'BR'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tInterestMst_H"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsQueuedAndApprovedByAnotherUser()
        ' The queued description Prime rate is read back by U with pk 1, and after U2 approves it
        ' is the value stored in the table.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Int("BR", "Prime rate"))(1)))
        Assert.Equal("Prime rate", Field(Run("evOprtnTag=U", Int("BR", pk:="1"))(1), "DESCR"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Int("BR"))(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tInterestMst WHERE CODE = 'BR'"))
        Assert.Equal("Prime rate", Sql("SELECT DESCR FROM LON_tInterestMst WHERE CODE = 'BR'"))
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnCode()
        ' No evUsrId is given to either call, so the same default user makes and approves; the
        ' approval is refused with status 0 and V040.
        Run("evOprtnTag=NC", Int("BR"))
        Dim r = Run("evOprtnTag=A", Int("BR"))
        Assert.Equal("0", r(0))
        Assert.Equal("V040", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub RejectWithoutPendingChangeFailsWithE001()
        ' Nothing is pending after a direct create, so U2's rejection answers status 0 with E001.
        Approved("BR")
        Dim r = Run("evOprtnTag=R;evUsrId=U2", Int("BR"))
        Assert.Equal("0", r(0))
        Assert.Equal("E001", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CreateWithoutDescriptionIsRefusedWithV017()
        ' A blank description is refused with V017 and nothing is stored.
        Assert.Equal("V017", Codes(Run("evOprtnTag=NC;evMnuId=M02", Int("BR", ""))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tInterestMst"))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesAtOnce()
        Approved("BR")
        ' The modify fetch returns the stored description and not the blank one sent; the M02
        ' confirm writes the new one at once with P001.
        Assert.Equal("Base rate", Field(Run("evOprtnTag=M;evMnuId=M02", Int("BR", ""))(1), "DESCR"))
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC;evMnuId=M02", Int("BR", "Benchmark rate"))(1)))
        Assert.Equal("Benchmark rate", Sql("SELECT DESCR FROM LON_tInterestMst WHERE CODE = 'BR'"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsThenRejectMarksRow()
        Approved("BR")
        ' The change waits, and the fetch shows the pending description. U2's rejection (P004)
        ' marks SendToEdit R and keeps Base rate in the table.
        Run("evOprtnTag=MC", Int("BR", "Benchmark rate"))
        Assert.Equal("Benchmark rate", Field(Run("evOprtnTag=M", Int("BR", ""))(1), "DESCR"))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Int("BR"))(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tInterestMst WHERE CODE = 'BR'"))
        Assert.Equal("Base rate", Sql("SELECT DESCR FROM LON_tInterestMst WHERE CODE = 'BR'"))
    End Sub

    <Fact>
    Public Sub ViewAndHistoryShowStoredVersions()
        Approved("BR")
        ' After a direct change, view shows the current description, while history entry 1 keeps
        ' the description from the original create.
        Run("evOprtnTag=MC;evMnuId=M02", Int("BR", "Benchmark rate"))
        Assert.Equal("Benchmark rate", Field(Run("evOprtnTag=V", Int("BR", ""))(1), "DESCR"))
        Assert.Equal("Base rate", Field(Run("evOprtnTag=H", Int("BR", "", "1"))(1), "DESCR"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' The draft is fetched with a blank code and pk 1 only; the answer carries both the saved
        ' description and Pk_ID 1.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Int("BR", "Draft one"))(1)))
        Dim g = Run("evOprtnTag=G", Int("", "", "1"))
        Assert.Equal("Draft one", Field(g(1), "DESCR"))
        Assert.Equal("1", Field(g(1), "Pk_ID"))
        ' GF updates the same draft, and GC on M02 turns it into the stored code and empties
        ' FRW_tDraft.
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Int("BR", "Draft two", "1"))(1)))
        Assert.Equal("-1", Run("evOprtnTag=GC;evMnuId=M02", Int("BR", "Draft two", "1"))(0))
        Assert.Equal("Draft two", Sql("SELECT DESCR FROM LON_tInterestMst WHERE CODE = 'BR'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub UIEventReturnsScreen()
        ' An onblur on DESCR answers with the screen's own data, so the description that was sent
        ' comes back.
        Assert.Equal("Base rate", Field(Screen().FnCallFrmUIEvent(Req("", Int("BR")), "DESCR", "onblur")(1), "DESCR"))
    End Sub

    <Fact>
    Public Sub CodeIsReadThenIssued()
        ' FuncGenCode reads the next INT code without using it up, so reading twice would still
        ' give 1. FuncSetCode issues that code, and only after it does the read move on to 2.
        Dim om = CType(Screen(), OM_InterestMaster)
        Assert.Equal("1", om.FuncGenCode(Nothing, "INT"))
        Assert.Equal("1", om.FuncSetCode(Nothing, "INT"))
        Assert.Equal("2", om.FuncGenCode(Nothing, "INT"))
    End Sub

    <Fact>
    Public Sub ListItemsAreApprovedCodes()
        ' BR is approved and PR is only queued, so the list holds exactly one ItemCode, BR.
        Approved("BR")
        Run("evOprtnTag=NC", Int("PR", "Pending"))
        Dim xml = CType(Screen(), OM_InterestMaster).FnRtnListItem("InterestMaster", Req("", Int("")))
        Assert.Equal("BR", Field(xml, "ItemCode"))
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(xml, "<ItemCode>").Count)
    End Sub
End Class
