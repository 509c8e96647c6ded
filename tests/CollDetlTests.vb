Imports System.Xml.Linq
Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Tests of OM_CollDetl, one request per operation. The constructor seeds account A1 so that
''' creates and views can find it, and Approved() gives a test a committed collateral with id 1.
''' </summary>
Public Class CollDetlTests
    Inherits ScreenTest

    ''' <summary>
    ''' Every amount column of the grid row is sent as "0", so SecWorth is the only nonzero amount
    ''' the tests can read back.
    ''' </summary>
    Private Shared ReadOnly Amounts() As String = {"Margin", "Value_per_Unit", "PledgeToBank", "PledgeToOthIns", "InsurAmt", "InsurPremAmt", "Income", "FaceValue",
        "SurrenderValue", "ArticleValue", "TotValue", "ValueOfStock", "SalesTrnOver"}

    Private Shared Function Screen() As OM_CollDetl
        Return New OM_CollDetl With {.ScrXmlSchema = "LON_tCollatDetl.xml", .ScrXmlCaption = "LON_tCollatDetl_Caption.xml"}
    End Function

    ''' <summary>The collateral grid: one property of the worth given with one document, new ("NEW") or existing (its id).</summary>
    Private Shared Function Grid(Optional ByVal worth As String = "500000", Optional ByVal id As String = "NEW") As String
        ' The document grid travels as a string attribute of the collateral row. For a new
        ' collateral its link id is empty, so the document attaches to the collateral being
        ' created.
        Dim docs As New XElement("NewDataSet", New XElement("ITEMDET", New XAttribute("Coll_ID_LON_tCollatDocuments", If(id = "NEW", "", id)),
            New XAttribute("SeqNo", " "), New XAttribute("DocName", "Sale deed"), New XAttribute("GrdRecStatus", "I")))
        ' CollExt follows the id argument: N for "NEW", Y for an existing id such as "1", which is
        ' what turns Grid("650000", "1") into a change of collateral 1.
        Dim row As New XElement("ITEMDET", New XAttribute("Coll_ID", id), New XAttribute("CollType", "PROP"), New XAttribute("CollExt", If(id = "NEW", "N", "Y")),
            New XAttribute("GrdRecStatus", "I"), New XAttribute("SecCode", ""), New XAttribute("InsurReq", "N"), New XAttribute("SecWorth", worth),
            Amounts.Select(Function(a) New XAttribute(a, "0")), New XAttribute("HdnColtDocuments", docs.ToString(SaveOptions.DisableFormatting)))
        ' DisableFormatting keeps the XML on one line with no added whitespace, so asserted
        ' fragments such as SecWorth="500000" match as plain substrings.
        Return New XElement("NewDataSet", row).ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>
    ''' grd = "" sends an empty grid, so a fetch can only show what is stored; Nothing falls back to
    ''' Grid(), the default 500000 property.
    ''' </summary>
    Private Shared Function Coll(Optional ByVal grd As String = Nothing, Optional ByVal acct As String = "A1", Optional ByVal pk As String = "", Optional ByVal collId As String = "",
                                 Optional ByVal secCode As String = "") As String()()
        ' HDU_PK_ID carries the key that the U, G, H and draft-update operations use to pick a
        ' queued entry or draft.
        Return {New String() {"LON_tCollatAcctLink", "BrID=001", "PrdID=HL", "AcctID=" & acct, "DBrID=", "DPrdID=", "DAcctID=Asha Rao"},
                New String() {"LON_tCollatDocuments", "SeqNo=", "DocName="},
                New String() {"LON_tCollatDetl", "Coll_ID=" & collId, "CollType=PROP", "SecCode=" & secCode, "InsurReq=N"},
                New String() {"LON_tCollatAMDetl", "RtOfRCBook=N", "New_or_Old=New"}, New String() {"LON_tCollatProp", "IncomeEarned=N"},
                New String() {"TBLCONTROL", "ColtDetGrd_GrdXml=" & If(grd, Grid()), "CollatDoc_GrdXml=", "BusnsDate=", "OprBrID=", "CollExt=N", "MarginHdn="},
                New String() {"TBLOMTASK", "CTLID=", "ENABLE=", "VISIBLE=", "READONLY=", "ROWHIDE=", "CLEARCTL=", "FOCUSTOCTRL="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Private Shared Function Run(ByVal env As String, ByVal tables()() As String) As String()
        ' "evOprtnTag=" is 11 characters, so for example "evOprtnTag=NC;evMnuId=M02" yields "NC".
        ' First throws if the environment holds no tag.
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req(env, tables)
        ' A delete is checked first, because "D" must not fall through to the set call.
        If tag = "D" Then Return Screen().FnDeleteFrmDB(xml)
        ' String Contains tests for a substring, so without the length check a two-letter tag such
        ' as "VH" would count as a fetch. Single letters among N, M, U, V, H and G fetch; NC, MC,
        ' NF, GF, GC, A and R save through FnSetToDB with "N".
        Return If("NMUVHG".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml), Screen().FnSetToDB(xml, "N"))
    End Function

    Public Sub New()
        ' Branch 001, product HL and account A1 match Coll()'s defaults; account A9 is absent,
        ' which is how the V023 refusal is produced.
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, CusID, MemLName) VALUES ('001', 'HL', 'A1', 'C1', 'Asha Rao')")
    End Sub

    ''' <summary>Collateral 1 of account A1, created and approved by a checker.</summary>
    Private Shared Sub Approved()
        ' The create by the default user is queued (P006). Approval then runs as U2, because a
        ' maker approving its own entry is refused with V040, as the demand and defaulter tests
        ' show.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Coll())(1)))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Coll())(1)))
    End Sub

    <Fact>
    Public Sub InitPageTakesBranchAndDateAndHidesInsurance()
        ' The answer must name the TXTInsurNo control and set the task name TSK_PROP, besides
        ' taking the branch from evBrId.
        Dim r = Screen().FnInitPage(Req("evBrId=042;evOprtnTag=N", Coll()))
        Assert.Equal("042", Field(r(1), "OprBrID"))
        Assert.Equal("15/12/2026", Field(r(1), "BusnsDate"))
        Assert.Equal("TSK_PROP", Field(r(1), "evTASKNAME"))
        Assert.Contains("TXTInsurNo", r(1))
    End Sub

    <Fact>
    Public Sub NewShowsAccountNames()
        ' Without this product row DPrdID would have no name to show.
        Sql("INSERT INTO LON_tPrdMst VALUES ('HL', 'Housing loan')")
        Dim r = Run("evOprtnTag=N", Coll())
        Assert.Equal("-1", r(0))
        Assert.Equal("Housing loan", Field(r(1), "DPrdID"))
    End Sub

    <Fact>
    Public Sub CreateIsQueuedAndApprovalWritesCollateralWithDocumentAndHistory()
        ' The first collateral gets id 1, and its link row stays unapproved (N) until a checker
        ' acts.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Coll())(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM LON_tCollatAcctLink WHERE Coll_ID = '1'"))
        Run("evOprtnTag=A;evUsrId=U2", Coll())
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tCollatAcctLink WHERE Coll_ID = '1'"))
        Assert.Equal("500000", Sql("SELECT SecWorth FROM LON_tCollatDetl WHERE Coll_ID = '1'"))
        Assert.Equal("Sale deed", Sql("SELECT DocName FROM LON_tCollatDocuments WHERE Coll_ID = '1' AND SeqNo = '1'"))
        ' The approval leaves one history row.
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tCollatDetl_H"))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedAtOnce()
        ' Menu M02 adds P020 before P006, and the link row is approved with no checker step.
        Assert.Equal("P020,P006", Codes(Run("evOprtnTag=NC;evMnuId=M02", Coll())(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tCollatAcctLink"))
    End Sub

    <Fact>
    Public Sub CreateForUnknownAccountIsRefusedWithV023()
        Assert.Equal("V023", Codes(Run("evOprtnTag=NC", Coll(acct:="A9"))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tCollatDetl"))
    End Sub

    <Fact>
    Public Sub ModifyShowsCollateralsWithDocuments()
        Approved()
        ' Coll("") sends an empty grid, so both grids in the answer come from the stored
        ' collateral and its document.
        Dim m = Run("evOprtnTag=M", Coll(""))
        Assert.Contains("SecWorth=""500000""", Field(m(1), "ColtDetGrd_GrdXml"))
        Assert.Contains("Sale deed", Field(m(1), "CollatDoc_GrdXml"))
        Assert.Equal("N", Field(m(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub ChangeOnDirectMenuIsWrittenAtOnce()
        Approved()
        ' On menu M02 the change to 650000 is written at once, with P020 before P001.
        Assert.Equal("P020,P001", Codes(Run("evOprtnTag=MC;evMnuId=M02", Coll(Grid("650000", "1")))(1)))
        Assert.Equal("650000", Sql("SELECT SecWorth FROM LON_tCollatDetl WHERE Coll_ID = '1'"))
    End Sub

    <Fact>
    Public Sub ChangeOnApprovalMenuIsQueuedAndModifyShowsIt()
        Approved()
        ' Without M02 the change is only queued (P001), yet a later M fetch already shows 650000.
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC", Coll(Grid("650000", "1")))(1)))
        Assert.Contains("650000", Field(Run("evOprtnTag=M", Coll(""))(1), "ColtDetGrd_GrdXml"))
    End Sub

    <Fact>
    Public Sub OneScreenApprovesTwice()
        ' One screen object approves twice, so whatever the first approval leaves in the instance
        ' must not stop the second, which writes 650000.
        Dim checker = Screen()
        Run("evOprtnTag=NC", Coll())
        Assert.Equal("P003", Codes(checker.FnSetToDB(Req("evOprtnTag=A;evUsrId=U2", Coll()), "N")(1)))
        Run("evOprtnTag=MC", Coll(Grid("650000", "1")))
        Assert.Equal("P003", Codes(checker.FnSetToDB(Req("evOprtnTag=A;evUsrId=U2", Coll()), "N")(1)))
        Assert.Equal("650000", Sql("SELECT SecWorth FROM LON_tCollatDetl WHERE Coll_ID = '1'"))
    End Sub

    <Fact>
    Public Sub PendingEntryIsFetchedByItsKey()
        ' The worth 42 marks this queued entry, which is fetched back with key 1.
        Run("evOprtnTag=NC", Coll(Grid("42")))
        Assert.Contains("42", Field(Run("evOprtnTag=U", Coll(pk:="1"))(1), "ColtDetGrd_GrdXml"))
    End Sub

    <Fact>
    Public Sub ViewShowsCollaterals()
        Approved()
        ' Coll("") again sends an empty grid, so 500000 can only come from storage.
        Dim v = Run("evOprtnTag=V", Coll(""))
        Assert.Equal("-1", v(0))
        Assert.Contains("500000", Field(v(1), "ColtDetGrd_GrdXml"))
    End Sub

    <Fact>
    Public Sub ViewOfAccountWithoutCollateralsGivesV023()
        ' No collateral exists for A1, so the view answers V023.
        Assert.Equal("V023", Codes(Run("evOprtnTag=V", Coll(""))(1)))
    End Sub

    <Fact>
    Public Sub HistoryShowsEarlierValues()
        Approved()
        Run("evOprtnTag=MC;evMnuId=M02", Coll(Grid("650000", "1")))
        ' After the direct change to 650000, history with key 1 must still show the earlier
        ' 500000.
        Assert.Contains("500000", Field(Run("evOprtnTag=H", Coll("", pk:="1"))(1), "ColtDetGrd_GrdXml"))
    End Sub

    <Fact>
    Public Sub RejectMarksCollateralsRejected()
        Run("evOprtnTag=NC", Coll())
        ' A rejection by U2 answers P004 and marks both the link row and the queue entry R.
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Coll())(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tCollatAcctLink"))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' A draft saved with worth 11 (P005) is fetched by key 1, updated to 12 (P005) and then
        ' created; the count of 0 shows that the create drops the draft.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Coll(Grid("11")))(1)))
        Assert.Contains("11", Field(Run("evOprtnTag=G", Coll("", pk:="1"))(1), "ColtDetGrd_GrdXml"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Coll(Grid("12"), pk:="1"))(1)))
        Assert.Equal("-1", Run("evOprtnTag=GC", Coll(Grid("12"), pk:="1"))(0))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAccountsCollaterals()
        Approved()
        Assert.Equal("P002", Codes(Run("evOprtnTag=D", Coll())(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tCollatAcctLink"))
    End Sub

    <Fact>
    Public Sub DeleteOfAccountWithoutCollateralsReportsFailure()
        ' With nothing to delete the status is 0.
        Assert.Equal("0", Run("evOprtnTag=D", Coll())(0))
    End Sub

    <Fact>
    Public Sub CollateralEventBringsAnExistingCollateral()
        Approved()
        ' A known Coll_ID in the onchange event fills the row with the stored worth and its
        ' documents.
        Dim r() As String = Screen().FnCallFrmUIEvent(Req("evOprtnTag=N", Coll(collId:="1")), "TXTColl_ID", "onchange")
        Assert.Equal("-1", r(0))
        Assert.Equal("500000", Field(r(1), "SecWorth"))
        Assert.Contains("Sale deed", Field(r(1), "CollatDoc_GrdXml"))
    End Sub

    <Fact>
    Public Sub SecurityEventGivesTypeAndMargin()
        ' The master row gives the type AM and the margin 25; the unknown code S9 answers V023.
        Sql("INSERT INTO LON_tSecMaster (SecCode, SecName, SecType, Margin) VALUES ('S1', 'Gold', 'AM', '25')")
        Dim r() As String = Screen().FnCallFrmUIEvent(Req("evOprtnTag=N", Coll(secCode:="S1")), "TXTSecCode", "onchange")
        Assert.Equal("AM", Field(r(1), "CollType"))
        Assert.Equal("25", Field(r(1), "MarginHdn"))
        Assert.Equal("V023", Codes(Screen().FnCallFrmUIEvent(Req("evOprtnTag=N", Coll(secCode:="S9")), "TXTSecCode", "onchange")(1)))
    End Sub

    <Fact>
    Public Sub HiddenButtonSetsTasks()
        Dim r() As String = Screen().FnCallFrmUIEvent(Req("evOprtnTag=N", Coll()), "btnHidden", "ServerClick")
        ' The hidden button's answer must name the control TTFTXTColl_ID.
        Assert.Contains("TTFTXTColl_ID", r(1))
    End Sub

    <Fact>
    Public Sub ListItemsAreApprovedCollaterals()
        Approved()
        ' After approval, collateral 1 is offered as a list item.
        Assert.Equal("1", Field(Screen().FnRtnListItem("Collateral", Req("", Coll())), "ItemCode"))
    End Sub

    <Fact>
    Public Sub CollateralIdIsIssuedInSequence()
        ' Each call builds a new screen, yet the ids come out as 1 and then 2, so the sequence is
        ' kept outside the screen object.
        Assert.Equal("1", Screen().FuncGenColl_ID(Nothing, "COLT"))
        Assert.Equal("2", Screen().FuncGenColl_ID(Nothing, "COLT"))
    End Sub
End Class
