Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Drives the security master screen against each test's own SQLite database. Each fact builds a
''' request with Sec, sends it through Run or straight to a screen method, and then checks the
''' returned status, the message codes, the fields, or the stored rows. Approved seeds rows on menu
''' M02, where a create is written and approved at once. The default menu M01 queues creates and
''' changes until a second user, U2, approves or rejects them. Within a fact, later calls read back
''' codes, pending entries and drafts that earlier calls made, and they find them through HDU_PK_ID.
''' </summary>
Public Class SecMasterTests
    Inherits MasterTest

    ''' <summary>
    ''' This returns As Object so the MasterTest base can drive it, and facts that need OM_SecMaster
    ''' members cast it back.
    ''' </summary>
    Protected Overrides Function Screen() As Object
        Return New OM_SecMaster With {.ScrXmlSchema = "LON_tSecMaster.xml", .ScrXmlCaption = "LON_tSecMaster_Caption.xml"}
    End Function

    ''' <summary>
    ''' Builds the three request tables: the security row, TBLCONTROL with an empty OprBrID for the
    ''' screen to fill, and TBLCONTROLDEF with HDU_PK_ID, the key of a pending or draft entry.
    ''' DTopLevel and DSecCode are sent empty, so any text they hold afterwards came from the
    ''' screen. Example: Sec("2", "Gold", "1") sends SecCode=2, SecName=Gold, TopLevel=1.
    ''' </summary>
    Private Shared Function Sec(ByVal code As String, Optional ByVal name As String = "Gold", Optional ByVal top As String = "", Optional ByVal pk As String = "") As String()()
        Return {New String() {"LON_tSecMaster", "SecCode=" & code, "SecName=" & name, "TopLevel=" & top, "DTopLevel=", "DSecCode="},
                New String() {"TBLCONTROL", "OprBrID="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    ''' <summary>
    ''' Menu M02 approves at once, so this seeds an approved row with no checker step; any status
    ''' other than "-1" fails the fact here.
    ''' </summary>
    Private Sub Approved(ByVal code As String, Optional ByVal name As String = "Gold", Optional ByVal top As String = "")
        Assert.Equal("-1", Run("evOprtnTag=NC;evMnuId=M02", Sec(code, name, top))(0))
    End Sub

    <Fact>
    Public Sub InitPageSetsOperatingBranch()
        ' OprBrID is sent empty and comes back as evBrId from the environment, 042 here.
        Assert.Equal("042", Field(Screen().FnInitPage(Req("evBrId=042", Sec("")))(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewGivesNextCodeAndTopSecurity()
        Approved("1", "All securities")
        ' After code 1 exists, N offers 2 as the next code, puts 1 into TopLevel and puts its name
        ' into DTopLevel.
        Dim r = Run("evOprtnTag=N", Sec(""))
        Assert.Equal("2", Field(r(1), "SecCode"))
        Assert.Equal("1", Field(r(1), "TopLevel"))
        Assert.Equal("All securities", Field(r(1), "DTopLevel"))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedUnderIssuedCode()
        ' The request shows code 7 but the row is stored as 1, the issued code. P010 reports that
        ' the code was replaced and P020 reports the direct approval, and exactly one history row
        ' is written.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Sec("7"))
        Assert.Equal("P010,P020", Codes(r(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tSecMaster WHERE SecCode = '1'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tSecMaster_H"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsQueuedAndApprovedByAnotherUser()
        ' On M01 the create answers P006 and waits. U with pk 1 reads the queued name back, and A
        ' by U2 answers P003 and sets Approved to Y.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Sec("1", "Silver"))(1)))
        Assert.Equal("Silver", Field(Run("evOprtnTag=U", Sec("1", pk:="1"))(1), "SecName"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Sec("1", "Silver", pk:="1"))(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tSecMaster WHERE SecCode = '1'"))
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnSecurity()
        Run("evOprtnTag=NC", Sec("1"))
        ' The maker, U1, approving the entry gets status "0" with V040, and the row stays
        ' unapproved.
        Dim r = Run("evOprtnTag=A", Sec("1", pk:="1"))
        Assert.Equal("0", r(0))
        Assert.Equal("V040", Codes(r(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM LON_tSecMaster WHERE SecCode = '1'"))
    End Sub

    <Fact>
    Public Sub CreateWithoutNameIsRefusedWithV017()
        ' An empty SecName is refused before any row is written.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Sec("1", ""))
        Assert.Equal("V017", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tSecMaster"))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesAtOnce()
        Approved("1")
        ' M returns the stored name even though the request's name is empty; MC on M02 writes at
        ' once with P001.
        Assert.Equal("Gold", Field(Run("evOprtnTag=M;evMnuId=M02", Sec("1", ""))(1), "SecName"))
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC;evMnuId=M02", Sec("1", "Gold jewels"))(1)))
        Assert.Equal("Gold jewels", Sql("SELECT SecName FROM LON_tSecMaster WHERE SecCode = '1'"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsThenRejectMarksRow()
        Approved("1")
        ' On M01 the stored name stays Gold while M shows the pending name. R by U2 answers P004,
        ' sets SendToEdit to R, and leaves Gold in place.
        Run("evOprtnTag=MC", Sec("1", "Gold jewels"))
        Assert.Equal("Gold jewels", Field(Run("evOprtnTag=M", Sec("1", ""))(1), "SecName"))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Sec("1"))(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tSecMaster WHERE SecCode = '1'"))
        Assert.Equal("Gold", Sql("SELECT SecName FROM LON_tSecMaster WHERE SecCode = '1'"))
    End Sub

    <Fact>
    Public Sub ViewOfUnknownCodeIsRefusedWithV023()
        ' Code 9 was never created, so the view answers status "0" with V023.
        Dim v = Run("evOprtnTag=V", Sec("9", ""))
        Assert.Equal("0", v(0))
        Assert.Equal("V023", Codes(v(1)))
    End Sub

    <Fact>
    Public Sub ViewShowsTopLevelNameAndHistoryEarlierVersion()
        Approved("1", "All securities")
        ' Code 2 sits under top level 1 and is then changed directly. V shows the new name with
        ' the parent's name, while H with pk 2 returns the earlier version.
        Approved("2", "Gold", "1")
        Run("evOprtnTag=MC;evMnuId=M02", Sec("2", "Gold jewels", "1"))
        Dim v = Run("evOprtnTag=V", Sec("2", ""))
        Assert.Equal("Gold jewels", Field(v(1), "SecName"))
        Assert.Equal("All securities", Field(v(1), "DTopLevel"))
        Assert.Equal("Gold", Field(Run("evOprtnTag=H", Sec("2", "", pk:="2"))(1), "SecName"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' Draft cycle: NF saves draft 1 with P005, G fetches it by pk, GF updates it with P005,
        ' and GC creates the row on M02 and empties FRW_tDraft.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Sec("1", "Draft one"))(1)))
        Assert.Equal("Draft one", Field(Run("evOprtnTag=G", Sec("", pk:="1"))(1), "SecName"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Sec("1", "Draft two", pk:="1"))(1)))
        Assert.Equal("-1", Run("evOprtnTag=GC;evMnuId=M02", Sec("1", "Draft two", pk:="1"))(0))
        Assert.Equal("Draft two", Sql("SELECT SecName FROM LON_tSecMaster WHERE SecCode = '1'"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub LowLevelEventSetsTask()
        Dim xml = Req("", {"LON_tSecMaster", "SecCode=2", "LowLevel=Y"}, {"TBLCONTROL", "OprBrID="})
        ' An onchange of LowLevel with Y sets evTASKNAME to "High Level".
        Assert.Equal("High Level", Field(Screen().FnCallFrmUIEvent(xml, "LowLevel", "onchange")(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub LowLevelFlagSwitchesBetweenLetterAndNumber()
        Dim ds As New DataSet
        ds.Tables.Add("LON_tSecMaster").Columns.Add("LowLevel")
        ds.Tables(0).Rows.Add("Y")
        ' FnChangeIntBool turns the letter Y in LowLevel into "1".
        Assert.Equal("1", CStr(CType(Screen(), OM_SecMaster).FnChangeIntBool(ds).Tables(0).Rows(0)("LowLevel")))
    End Sub

    <Fact>
    Public Sub SecurityCodeIsReadThenIssued()
        Approved("1")
        Dim om = CType(Screen(), OM_SecMaster)
        ' FnGenerateSecCode only reads the next code. FnSetSecCode issues that same code, 2, so
        ' the next read gives 3.
        Assert.Equal("2", om.FnGenerateSecCode(Nothing, "SEC"))
        Assert.Equal("2", om.FnSetSecCode(Nothing, "SEC"))
        Assert.Equal("3", om.FnGenerateSecCode(Nothing, "SEC"))
    End Sub

    <Fact>
    Public Sub ListItemsAreApprovedSecurities()
        Approved("1")
        ' Code 2 is still pending, so only the approved code 1 is listed, which gives exactly one
        ' ItemCode.
        Run("evOprtnTag=NC", Sec("2", "Pending"))
        Dim xml = CType(Screen(), OM_SecMaster).FnRtnListItem("SecMaster", Req("", Sec("")))
        Assert.Equal("Gold", Field(xml, "ItemDesc"))
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(xml, "<ItemCode>").Count)
    End Sub
End Class
