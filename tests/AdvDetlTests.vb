Imports WELNONO.OM_LOANS
Imports Xunit

Public Class AdvDetlTests
    Inherits ScreenTest

    ''' <summary>
    ''' Default address table for a new advocate: one ITEMDET row with STATUS "I" and no key
    ''' attributes. Adv sends it unless a test passes another, so every create also submits one
    ''' address row, and CreateOnDirectMenuIsApprovedWithAddress expects that row to be stored
    ''' approved.
    ''' </summary>
    Private Const Addr As String = "<NewDataSet><ITEMDET ADDTYPE=""1"" ADDDETL=""MG Road"" CNTDTL=""98450"" STATUS=""I"" /></NewDataSet>"

    ''' <summary>The stored address of advocate 1 as the modify screen sends it back.</summary>
    Private Const Stored As String = "<NewDataSet><ITEMDET PURPOSE=""AdvId"" ID=""1"" SUBID=""1"" ADDTYPE=""1"" ADDDETL=""Park St"" STATUS=""U"" /></NewDataSet>"

    ''' <summary>
    ''' Every call builds a new instance. Steps chained inside one test never share a screen object
    ''' and can only see each other's work through the database.
    ''' </summary>
    Private Shared Function Screen() As OM_AdvDetl
        Return New OM_AdvDetl With {.ScrXmlSchema = "SAM_tAdvDetl.xml", .ScrXmlCaption = "SAM_tAdvDetl_Caption.xml"}
    End Function

    ''' <summary>
    ''' Builds the three request tables: the screen's own row, TBLCONTROL with the address XML, and
    ''' TBLCONTROLDEF whose HDU_PK_ID is the key the U, G and H tests use to pick a pending, draft
    ''' or history entry. Passing "" as id leaves the id for the screen to fill, as the New tests
    ''' do.
    ''' </summary>
    Private Shared Function Adv(Optional ByVal id As String = "1", Optional ByVal name As String = "Rao", Optional ByVal pk As String = "", Optional ByVal addr As String = Addr) As String()()
        Return {New String() {"SAM_tAdvDetl", "BrID=001", "AdvId=" & id, "AdvLName=" & name, "DBrID=", "DAdvID=", "LowLevel=N"},
                New String() {"TBLCONTROL", "Address=" & addr, "Busnsdt=", "OprBrID="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Private Shared Function Run(ByVal env As String, ByVal tables()() As String) As String()
        ' Takes the tag from the semicolon-separated environment. In "evOprtnTag=NC;evMnuId=M02"
        ' the first item with the 11-character prefix gives "NC". First throws if no item carries
        ' the prefix.
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req(env, tables)
        ' A single letter found in N, M, U, V, H or G is a fetch, and any other tag (NC, MC, NF,
        ' GF, GC, A, R) goes to FnSetToDB. The length check matters because two-letter substrings
        ' such as "HG" or "UV" would also pass Contains.
        Return If("NMUVHG".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml), Screen().FnSetToDB(xml, "N"))
    End Function

    ''' <summary>Advocate 1 created through a menu that writes at once.</summary>
    Private Shared Sub Approved()
        ' Only evMnuId=M02 makes the create land approved at once with P020. Without it the create
        ' is queued with P006, as CreateOnApprovalMenuIsQueuedAndApproved shows, and later steps
        ' that expect a stored advocate 1 would fail.
        Assert.Equal("P020", Codes(Run("evOprtnTag=NC;evMnuId=M02", Adv())(1)))
    End Sub

    <Fact>
    Public Sub InitPageTakesBranchAndDateFromEnvironment()
        ' BrID is sent as "001" but the environment says 042. The test expects the environment
        ' branch to win for both BrID and OprBrID, and Busnsdt to be filled from the business
        ' date.
        Dim r = Screen().FnInitPage(Req("evBrId=042", Adv()))
        Assert.Equal("042", Field(r(1), "BrID"))
        Assert.Equal("042", Field(r(1), "OprBrID"))
        Assert.Equal("15/12/2026", Field(r(1), "Busnsdt"))
    End Sub

    <Fact>
    Public Sub NewGivesNextIdAndBranchName()
        Sql("INSERT INTO SAM_tBrMst VALUES ('001', 'Main branch')")
        ' The AdvId sequence is seeded at 6, so the next id offered must be 7. The branch row
        ' supplies the description that DBrID should show for branch 001.
        Sql("INSERT INTO FRW_tSequence VALUES ('AdvId', '', 6)")
        Dim r = Run("evOprtnTag=N", Adv(""))
        Assert.Equal("7", Field(r(1), "AdvId"))
        Assert.Equal("Main branch", Field(r(1), "DBrID"))
    End Sub

    <Fact>
    Public Sub NewAfterACreateOffersTheNextId()
        ' Without a seeded sequence row, the create of advocate 1 must still move the sequence, so
        ' the next New offers 2.
        Approved()
        Assert.Equal("2", Field(Run("evOprtnTag=N", Adv(""))(1), "AdvId"))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedWithAddress()
        Approved()
        Assert.Equal("Y", Sql("SELECT Approve FROM SAM_tAdvDetl WHERE AdvId = '1'"))
        ' A single create is expected to write exactly one history row.
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM SAM_tAdvDetl_H"))
        Assert.Equal("Y", Sql("SELECT APPROVE FROM SAM_tAddDetl WHERE PURPOSE = 'AdvId' AND ID = '1' AND ADDDETL = 'MG Road'"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsQueuedAndApproved()
        ' Without a menu id the create returns P006. The advocate and its address both stay
        ' unapproved until user U2 approves with A. After that, LstApprvdBy names U2 and no entry
        ' remains in FRW_tUnAuth.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Adv())(1)))
        Assert.Equal("N", Sql("SELECT Approve FROM SAM_tAdvDetl"))
        Assert.Equal("N", Sql("SELECT APPROVE FROM SAM_tAddDetl"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Adv())(1)))
        Assert.Equal("Y", Sql("SELECT Approve FROM SAM_tAdvDetl"))
        Assert.Equal("U2", Sql("SELECT LstApprvdBy FROM SAM_tAdvDetl"))
        Assert.Equal("Y", Sql("SELECT APPROVE FROM SAM_tAddDetl"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RenumberedCreateIsApproved()
        Run("evOprtnTag=NC", Adv())
        ' The first NC queued advocate 1, so a second create that again offers id 1 is expected to
        ' be saved under a new number with P010 among its codes. That is why the approval names id
        ' 2.
        Assert.Contains("P010", Codes(Run("evOprtnTag=NC", Adv(name:="Iyer"))(1)))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Adv("2"))(1)))
    End Sub

    <Fact>
    Public Sub CreateWithoutNameIsRefusedWithV017()
        ' A blank name is expected to answer status "0", not the "-1" of success, and the message
        ' text names the missing field.
        Dim r = Run("evOprtnTag=NC", Adv(name:=""))
        Assert.Equal("0", r(0))
        Assert.Equal("V017", Codes(r(1)))
        Assert.Contains("Advocate name", Field(r(1), "TEXT"))
    End Sub

    <Fact>
    Public Sub ModifyShowsStoredAdvocateAndAddress()
        Approved()
        ' Name and address are sent blank, so the asserted values can only come from the stored
        ' record. evRecModifiedStatus is "N" here, whereas with a pending entry ChgAccStatusTests
        ' expects "Y".
        Dim m = Run("evOprtnTag=M", Adv(name:="", addr:=""))
        Assert.Equal("Rao", Field(m(1), "AdvLName"))
        Assert.Contains("MG Road", Field(m(1), "Address"))
        Assert.Equal("N", Field(m(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub ChangeOnDirectMenuIsWrittenAtOnce()
        Approved()
        ' The direct change sends Stored, the address row in the shape the modify fetch returns,
        ' with its key and STATUS "U".
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC;evMnuId=M02", Adv(name:="Rao and Co", addr:=Stored))(1)))
        Assert.Equal("Rao and Co", Sql("SELECT AdvLName FROM SAM_tAdvDetl"))
    End Sub

    <Fact>
    Public Sub ChangeOnApprovalMenuIsQueuedAndModifyShowsIt()
        Approved()
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC", Adv(name:="Rao and Co"))(1)))
        ' Without M02 the change is queued under menu M01 with status P. The next modify fetch is
        ' still expected to show the queued name rather than the stored one.
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM FRW_tUnAuth WHERE MnuID = 'M01' AND Status = 'P'"))
        Assert.Equal("Rao and Co", Field(Run("evOprtnTag=M", Adv(name:=""))(1), "AdvLName"))
    End Sub

    <Fact>
    Public Sub QueuedChangeWritesNoAddressForStoredRows()
        Approved()
        ' The queued change sends back only the already stored address row, so the address table
        ' must still hold one row afterwards.
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC", Adv(name:="Rao and Co", addr:=Stored))(1)))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM SAM_tAddDetl"))
    End Sub

    <Fact>
    Public Sub PendingEntryIsFetchedByItsKey()
        Run("evOprtnTag=NC", Adv(name:="Iyer"))
        ' The queued create is the first pending entry, so key 1 fetched with tag U returns its
        ' name.
        Assert.Equal("Iyer", Field(Run("evOprtnTag=U", Adv(pk:="1"))(1), "AdvLName"))
    End Sub

    <Fact>
    Public Sub ViewShowsAdvocate()
        Approved()
        Dim v = Run("evOprtnTag=V", Adv(name:=""))
        ' View answers "-1" on success, the same status the other fetches use.
        Assert.Equal("-1", v(0))
        Assert.Equal("Rao", Field(v(1), "AdvLName"))
    End Sub

    <Fact>
    Public Sub ViewOfUnknownAdvocateGivesV023()
        Assert.Equal("V023", Codes(Run("evOprtnTag=V", Adv("9"))(1)))
    End Sub

    ''' <summary>
    ''' MC queues a rename, A by U2 applies it, and H with key 1 must then return the history row
    ''' holding the name from before the change.
    ''' </summary>
    <Fact>
    Public Sub HistoryShowsEarlierVersion()
        Approved()
        Run("evOprtnTag=MC", Adv(name:="Rao and Co"))
        Run("evOprtnTag=A;evUsrId=U2", Adv())
        Assert.Equal("Rao", Field(Run("evOprtnTag=H", Adv(name:="", pk:="1"))(1), "AdvLName"))
    End Sub

    <Fact>
    Public Sub RejectMarksAdvocateAndEntryRejected()
        Run("evOprtnTag=NC", Adv())
        ' Rejecting a queued create sets SendToEdit to R on the advocate and Status to R on its
        ' FRW_tUnAuth entry, and it does not delete either row.
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Adv())(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM SAM_tAdvDetl"))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    ''' <summary>
    ''' NF saves a draft (P005) and G reads it back by key 1. GF rewrites that same draft, and GC on
    ''' M02 turns it into an approved advocate (P020) and removes the draft row.
    ''' </summary>
    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Adv(name:="Draft"))(1)))
        Assert.Equal("Draft", Field(Run("evOprtnTag=G", Adv(name:="", pk:="1"))(1), "AdvLName"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Adv(name:="Draft two", pk:="1"))(1)))
        Assert.Equal("P020", Codes(Run("evOprtnTag=GC;evMnuId=M02", Adv(name:="Draft two", pk:="1"))(1)))
        Assert.Equal("Draft two", Sql("SELECT AdvLName FROM SAM_tAdvDetl"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub UiEventReturnsTheScreen()
        ' The UI event is given an empty environment and is expected to hand the screen back with
        ' "-1" and the submitted fields unchanged.
        Dim r() As String = Screen().FnCallFrmUIEvent(Req("", Adv()), "LowLevel", "onchange")
        Assert.Equal("-1", r(0))
        Assert.Equal("Rao", Field(r(1), "AdvLName"))
    End Sub

    <Fact>
    Public Sub ListItemsAreApprovedAdvocates()
        Approved()
        ' The Advocate list is read only after Approved has stored advocate 1, whose name is
        ' expected as ItemDesc.
        Assert.Equal("Rao", Field(Screen().FnRtnListItem("Advocate", Req("", Adv())), "ItemDesc"))
    End Sub

    <Fact>
    Public Sub AdvocateIdIsShownThenIssued()
        ' FuncGenAdvId only shows the next id and does not use it up, so calling it returns 1.
        ' FuncchkAdvId issues that 1, and the following FuncGenAdvId then gives 2.
        Assert.Equal("1", Screen().FuncGenAdvId(Nothing, "AdvId"))
        Assert.Equal("1", Screen().FuncchkAdvId(Nothing, "AdvId"))
        Assert.Equal("2", Screen().FuncGenAdvId(Nothing, "AdvId"))
    End Sub
End Class
