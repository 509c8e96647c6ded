Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Run and the shared helpers come from MasterTest; this class supplies the screen and the request
''' rows.
''' </summary>
Public Class DocTypeTests
    Inherits MasterTest

    Protected Overrides Function Screen() As Object
        Return New Om_DocType With {.ScrXmlSchema = "LON_tDocumentType.xml", .ScrXmlCaption = "LON_tDocumentType_Caption.xml"}
    End Function

    ''' <summary>
    ''' LowLevel is Y whenever a high-level code is given and N otherwise; DHighLevel is left blank
    ''' so the screen fills the parent's name; pk goes into HDU_PK_ID to pick a queued entry,
    ''' history row or draft.
    ''' </summary>
    Private Shared Function Doc(ByVal code As String, Optional ByVal name As String = "Title deed", Optional ByVal high As String = "", Optional ByVal pk As String = "") As String()()
        Return {New String() {"LON_tDocumentType", "DocCode=" & code, "DocName=" & name, "HighLevel=" & high, "DHighLevel=", "LowLevel=" & If(high = "", "N", "Y")},
                New String() {"TBLCONTROL", "opbrid="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    ''' <summary>
    ''' On M02 the create is approved at once; the helper asserts status -1.
    ''' </summary>
    Private Sub Approved(ByVal code As String, Optional ByVal name As String = "Title deed", Optional ByVal high As String = "")
        Assert.Equal("-1", Run("evOprtnTag=NC;evMnuId=M02", Doc(code, name, high))(0))
    End Sub

    <Fact>
    Public Sub InitPageSetsOperatingBranch()
        ' The operating branch is copied from evBrId, so 042 in gives 042 back in opbrid.
        Assert.Equal("042", Field(Screen().FnInitPage(Req("evBrId=042", Doc("")))(1), "opbrid"))
    End Sub

    ''' <summary>
    ''' With type 1 approved, N proposes code 2 and offers 1 as its high level.
    ''' </summary>
    <Fact>
    Public Sub NewGivesNextCodeAndTopTypeAsHighLevel()
        Approved("1", "Property")
        Dim r = Run("evOprtnTag=N", Doc(""))
        Assert.Equal("2", Field(r(1), "DocCode"))
        Assert.Equal("1", Field(r(1), "HighLevel"))
    End Sub

    ''' <summary>
    ''' A direct create answers P020, is approved at once and writes one history row.
    ''' </summary>
    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedWithHistory()
        Assert.Equal("P020", Codes(Run("evOprtnTag=NC;evMnuId=M02", Doc("1"))(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tDocumentType WHERE DocCode = '1'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tDocumentType_H"))
    End Sub

    ''' <summary>
    ''' Without M02 the create is queued (P006, Approved N); U with pk 1 shows the pending name, and
    ''' approval by U2 answers P003 and sets Approved Y.
    ''' </summary>
    <Fact>
    Public Sub CreateOnApprovalMenuIsQueuedAndApprovedByAnotherUser()
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Doc("1", "Sale deed"))(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM LON_tDocumentType WHERE DocCode = '1'"))
        Assert.Equal("Sale deed", Field(Run("evOprtnTag=U", Doc("1", pk:="1"))(1), "DocName"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Doc("1"))(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tDocumentType WHERE DocCode = '1'"))
    End Sub

    ''' <summary>
    ''' Approval by the default user who made the entry answers 0 with V040, and the row stays
    ''' unapproved.
    ''' </summary>
    <Fact>
    Public Sub MakerCannotApproveOwnType()
        Run("evOprtnTag=NC", Doc("1"))
        Dim r = Run("evOprtnTag=A", Doc("1"))
        Assert.Equal("0", r(0))
        Assert.Equal("V040", Codes(r(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM LON_tDocumentType WHERE DocCode = '1'"))
    End Sub

    ''' <summary>
    ''' An empty name is refused with V017 and no row is written.
    ''' </summary>
    <Fact>
    Public Sub CreateWithoutNameIsRefusedWithV017()
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Doc("1", ""))
        Assert.Equal("V017", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tDocumentType"))
    End Sub

    ''' <summary>
    ''' M on M02 with a blank name returns the stored name; MC on M02 writes the new name at once
    ''' with P001.
    ''' </summary>
    <Fact>
    Public Sub ModifyOnDirectMenuWritesAtOnce()
        Approved("1")
        Assert.Equal("Title deed", Field(Run("evOprtnTag=M;evMnuId=M02", Doc("1", ""))(1), "DocName"))
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC;evMnuId=M02", Doc("1", "Lease deed"))(1)))
        Assert.Equal("Lease deed", Sql("SELECT DocName FROM LON_tDocumentType WHERE DocCode = '1'"))
    End Sub

    ''' <summary>
    ''' Without M02 the change waits and M shows the pending name; rejection by U2 marks the row R
    ''' while the stored name keeps its first value.
    ''' </summary>
    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsThenRejectMarksRow()
        Approved("1")
        Run("evOprtnTag=MC", Doc("1", "Lease deed"))
        Assert.Equal("Lease deed", Field(Run("evOprtnTag=M", Doc("1", ""))(1), "DocName"))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Doc("1"))(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tDocumentType WHERE DocCode = '1'"))
        Assert.Equal("Title deed", Sql("SELECT DocName FROM LON_tDocumentType WHERE DocCode = '1'"))
    End Sub

    ''' <summary>
    ''' Type 2 sits under type 1; its view fills DHighLevel with type 1's name, and history with pk
    ''' 2 returns the name from before the direct change.
    ''' </summary>
    <Fact>
    Public Sub ViewShowsHighLevelNameAndHistoryEarlierVersion()
        Approved("1", "Property")
        Approved("2", "Sale deed", "1")
        Run("evOprtnTag=MC;evMnuId=M02", Doc("2", "Lease deed", "1"))
        Dim v = Run("evOprtnTag=V", Doc("2", ""))
        Assert.Equal("Lease deed", Field(v(1), "DocName"))
        Assert.Equal("Property", Field(v(1), "DHighLevel"))
        Assert.Equal("Sale deed", Field(Run("evOprtnTag=H", Doc("2", "", pk:="2"))(1), "DocName"))
    End Sub

    <Fact>
    Public Sub ViewOfUnknownCodeIsRefusedWithV002()
        ' Code 9 was never created, so View answers V002.
        Assert.Equal("V002", Codes(Run("evOprtnTag=V", Doc("9", ""))(1)))
    End Sub

    ''' <summary>
    ''' NF saves a draft, G with pk 1 fetches it, GF replaces it, and GC on M02 creates the type and
    ''' leaves no draft row.
    ''' </summary>
    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Doc("1", "Draft one"))(1)))
        Assert.Equal("Draft one", Field(Run("evOprtnTag=G", Doc("", pk:="1"))(1), "DocName"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Doc("1", "Draft two", pk:="1"))(1)))
        Assert.Equal("-1", Run("evOprtnTag=GC;evMnuId=M02", Doc("1", "Draft two", pk:="1"))(0))
        Assert.Equal("Draft two", Sql("SELECT DocName FROM LON_tDocumentType WHERE DocCode = '1'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub LowLevelEventTogglesHighLevelTask()
        ' A high-level code makes Doc send LowLevel Y and the onchange event answers HighLevelEn;
        ' without one LowLevel is N and the answer is HighLevelDis.
        Assert.Equal("HighLevelEn", Field(Screen().FnCallFrmUIEvent(Req("", Doc("2", high:="1")), "LowLevel", "onchange")(1), "evTASKNAME"))
        Assert.Equal("HighLevelDis", Field(Screen().FnCallFrmUIEvent(Req("", Doc("2")), "LowLevel", "onchange")(1), "evTASKNAME"))
    End Sub
End Class
