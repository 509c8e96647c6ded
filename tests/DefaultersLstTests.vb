Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Tests of OM_DefaultersLst. The constructor gives customer C1 a name and an approved address, and
''' Listed() gives a test an approved entry with one default row.
''' </summary>
Public Class DefaultersLstTests
    Inherits ScreenTest

    ''' <summary>
    ''' {0} is GrdRecStatus, {1} SlNo and {2} AcctID: "I||A1" inserts a row for A1 with no number
    ''' yet, "U|1|A9" updates row 1 and "D|1|A1" deletes it.
    ''' </summary>
    Private Const Row As String = "<NewDataSet><ITEMDET GrdRecStatus=""{0}"" SlNo=""{1}"" AcctID=""{2}"" DefaultDt=""01/11/2026"" DefaultAmt=""5000""/></NewDataSet>"

    Private Shared Function Screen() As OM_DefaultersLst
        Return New OM_DefaultersLst With {.ScrXmlSchema = "DefaultersLst.xml", .ScrXmlCaption = "DefaultersLst_Caption.xml"}
    End Function

    ''' <summary>
    ''' grid = "" sends an empty grid; otherwise the string must hold two bars, so that g has the
    ''' three parts the format needs.
    ''' </summary>
    Private Shared Function Lst(Optional ByVal cusID As String = "C1", Optional ByVal grid As String = "I||A1", Optional ByVal pk As String = "", Optional ByVal remarks As String = "Two EMIs missed") As String()()
        Dim g() As String = grid.Split("|"c)
        ' If() evaluates only the chosen branch, so an empty grid never reaches g(1) or g(2),
        ' which would be out of range after Split.
        Return {New String() {"LON_tDefaultersList", "CusID=" & cusID, "Remarks=" & remarks}, New String() {"CUS_tCusMst", "MemFName="}, New String() {"SAM_tAddDetl", "ADDRESS="},
                New String() {"TBLCONTROL", "OpBrid=001", "AddRdOnly=", "GDefaulterLst_GrdXml=" & If(grid = "", "", String.Format(Row, g(0), g(1), g(2)))},
                New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Private Shared Function Run(ByVal env As String, Optional ByVal tables()() As String = Nothing) As String()
        ' Without tables, the default request is for C1 with one new default for A1.
        Dim xml As String = Req(env, If(tables, Lst()))
        If env.Contains("evOprtnTag=D") Then Return Screen().FnDeleteFrmDB(xml)
        ' Routing reads the whole environment string: any C or F, or the tags A and R, saves;
        ' anything else fetches. This holds only while the environment keys used here (evOprtnTag,
        ' evUsrId, evMnuId) contain no capital C or F.
        Return If(env.Contains("C") OrElse env.Contains("F") OrElse env.Contains("=A") OrElse env.Contains("=R"), Screen().FnSetToDB(xml, "N"), Screen().FnFetchFrmDB(xml))
    End Function

    ''' <summary>C1 on the list, approved, with one default (SlNo 1).</summary>
    Private Shared Sub Listed()
        ' Created by the default user, then approved by U2, since the maker's own approval is
        ' refused with V040.
        Run("evOprtnTag=NC")
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2")(1)))
    End Sub

    Public Sub New()
        Sql("INSERT INTO CUS_tCusMst VALUES ('C1', 'Rao')")
        Sql("INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDTYPE, ADDDETL, APPROVE) VALUES ('CUS', 'C1', '1', 'P', '1 Main St', 'Y')")
    End Sub

    <Fact>
    Public Sub InitPageTakesBranch()
        Assert.Equal("042", Field(Screen().FnInitPage(Req("evBrId=042", Lst()))(1), "OpBrid"))
    End Sub

    <Fact>
    Public Sub NewFetchFillsCustomerNameAndAddress()
        Dim r = Run("evOprtnTag=N")
        Assert.Equal("-1", r(0))
        Assert.Equal("Rao", Field(r(1), "MemFName"))
        Assert.Contains("1 Main St", Field(r(1), "ADDRESS"))
        ' FnFillCusDetl called directly must give the same name as the N fetch.
        Assert.Equal("Rao", Field(Screen().FnFillCusDetl(Req("", Lst()))(1), "MemFName"))
    End Sub

    <Fact>
    Public Sub CreateWaitsForApprovalThenApproveKeepsHistory()
        Dim r = Run("evOprtnTag=NC;evMnuId=M02")
        Assert.Equal("P006", Codes(r(1)))
        ' Even on menu M02 the create is queued: the header is unapproved with SendToEdit Y, and
        ' the detail row for A1 is already stored.
        Assert.Equal("N|Y|A1", Sql("SELECT Approved || '|' || SendToEdit || '|' || (SELECT AcctID FROM LON_tDefaultersDetl) FROM LON_tDefaultersList"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2;evMnuId=M02")(1)))
        Assert.Equal("Y|N", Sql("SELECT Approved || '|' || SendToEdit FROM LON_tDefaultersList"))
        ' The remarks are sent blank, so "Two EMIs missed" can only come from the stored history
        ' copy with key 1.
        Dim h = Run("evOprtnTag=H", Lst(pk:="1", remarks:=""))
        Assert.Equal("Two EMIs missed", Field(h(1), "Remarks"))
        Assert.Contains("AcctID=""A1""", Field(h(1), "GDefaulterLst_GrdXml"))
    End Sub

    <Fact>
    Public Sub RefusedOrFailedApprovalAnswersFailure()
        Run("evOprtnTag=NC")
        ' The maker's own approval answers 0 with V040; once the header row is deleted, U2's
        ' approval answers 0 with E014.
        Dim r = Run("evOprtnTag=A")
        Assert.Equal("0|V040", r(0) & "|" & Codes(r(1)))
        Sql("DELETE FROM LON_tDefaultersList")
        r = Run("evOprtnTag=A;evUsrId=U2")
        Assert.Equal("0|E014", r(0) & "|" & Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ModifyFetchShowsListWithAddress()
        Listed()
        Dim r = Run("evOprtnTag=M", Lst(remarks:=""))
        Assert.Equal("-1", r(0))
        Assert.Equal("Two EMIs missed", Field(r(1), "Remarks"))
        Assert.Contains("SlNo=""1""", Field(r(1), "GDefaulterLst_GrdXml"))
        Assert.Contains("1 Main St", Field(r(1), "ADDRESS"))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuAddsDefaultAtOnce()
        Listed()
        ' On M02 the new default is written at once beside A1, and SendToEdit stays N.
        Dim r = Run("evOprtnTag=MC;evMnuId=M02", Lst(grid:="I||A2"))
        Assert.Equal("P001", Codes(r(1)))
        Assert.Equal("A1,A2|N", Sql("SELECT (SELECT group_concat(AcctID) FROM LON_tDefaultersDetl) || '|' || SendToEdit FROM LON_tDefaultersList"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuIsQueuedAndShownAsPending()
        Listed()
        ' The change is queued with SendToEdit Y, fetched back with the newest queue key, and a
        ' rejection then sets SendToEdit to R.
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC", Lst(grid:="U|1|A9", remarks:="Cleared"))(1)))
        Assert.Equal("Y", Sql("SELECT SendToEdit FROM LON_tDefaultersList"))
        Dim r = Run("evOprtnTag=U", Lst(pk:=Sql("SELECT MAX(PkID) FROM FRW_tUnAuth")))
        Assert.Equal("Cleared", Field(r(1), "Remarks"))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2")(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tDefaultersList"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuLeavesEntryUntilApproved()
        Listed()
        Dim t = Lst(grid:="D|1|A1", remarks:="Cleared")
        ' t(3)(3) is the grid field of TBLCONTROL. Substring(12) drops the 12-character
        ' "<NewDataSet>", so a second ITEMDET inserting A3 takes the place of the closing tag; the
        ' grid deletes row 1 and adds A3.
        t(3)(3) = t(3)(3).Replace("</NewDataSet>", String.Format(Row, "I", "", "A3").Substring(12))
        Run("evOprtnTag=MC", t)
        Const Q As String = "SELECT Remarks || '|' || (SELECT group_concat(AcctID) FROM LON_tDefaultersDetl) FROM LON_tDefaultersList"
        ' Before approval the stored entry is unchanged; only approval applies both the remark and
        ' the row swap.
        Assert.Equal("Two EMIs missed|A1", Sql(Q))
        Run("evOprtnTag=A;evUsrId=U2")
        Assert.Equal("Cleared|A3", Sql(Q))
    End Sub

    <Fact>
    Public Sub RejectWithNothingWaitingAnswersFailure()
        Dim r = Run("evOprtnTag=R;evUsrId=U2")
        ' With nothing queued, a rejection answers 0 with E001.
        Assert.Equal("0|E001", r(0) & "|" & Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ViewOfCustomerNotOnListGivesV083()
        Dim r = Run("evOprtnTag=V")
        ' C1 is not on the list yet, so the view answers V083, and it succeeds once the entry is
        ' listed.
        Assert.Equal("V083", Codes(r(1)))
        Listed()
        Assert.Equal("-1", Run("evOprtnTag=V")(0))
    End Sub

    <Fact>
    Public Sub DraftIsSavedChangedFetchedAndCreated()
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF")(1)))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Lst(pk:="1", remarks:="Draft two"))(1)))
        Assert.Equal("Draft two", Field(Run("evOprtnTag=G", Lst(pk:="1"))(1), "Remarks"))
        ' Creating from the changed draft is queued like any create (P006).
        Assert.Equal("P006", Codes(Run("evOprtnTag=GC", Lst(pk:="1"))(1)))
    End Sub

    <Fact>
    Public Sub CreateFromDraftOfNewCustomerDropsTheDraft()
        Run("evOprtnTag=NF")
        Run("evOprtnTag=GC", Lst(pk:="1"))
        ' The draft is dropped and exactly one queue entry stays.
        Assert.Equal("0|1", Sql("SELECT (SELECT COUNT(*) FROM FRW_tDraft) || '|' || COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub CreateFromDraftThatIsGoneIsRefused()
        ' No draft has key 9, so the create answers 0 with P027 among its codes, and no header row
        ' is written.
        Dim r = Run("evOprtnTag=GC", Lst(pk:="9"))
        Assert.Equal("0", r(0))
        Assert.Contains("P027", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tDefaultersList"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesUnapprovedEntryButNotOneWithChangePending()
        Run("evOprtnTag=NC")
        ' An unapproved entry can be deleted (P002). Once it is approved and has a change queued,
        ' the delete is refused with V099 and the row stays.
        Assert.Equal("P002", Codes(Run("evOprtnTag=D")(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tDefaultersDetl"))
        Listed()
        Run("evOprtnTag=MC", Lst(remarks:="Cleared"))
        Assert.Equal("V099", Codes(Run("evOprtnTag=D")(1)))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tDefaultersList"))
    End Sub

    <Fact>
    Public Sub UIEventGivesScreenBack()
        ' The UI event hands the screen back with the CusID it was given.
        Assert.Equal("C1", Field(Screen().FnCallFrmUIEvent(Req("", Lst()), "TXTCusID", "TextChanged")(1), "CusID"))
    End Sub

    <Fact>
    Public Sub DefaultWithoutAccountIsRefusedWithV017()
        ' "I||" gives a default row with an empty account, which is refused with V017 before
        ' anything is written.
        Dim r = Run("evOprtnTag=NC", Lst(grid:="I||"))
        Assert.Equal("V017", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tDefaultersList"))
    End Sub

    <Fact>
    Public Sub CreateOfUnknownCustomerIsRefusedWithV023()
        ' C9 is not in the customer master.
        Dim r = Run("evOprtnTag=NC", Lst("C9"))
        Assert.Equal("0|V023", r(0) & "|" & Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CreateWhoseDataLayerFailsIsNotSwallowed()
        ' With the detail table gone, the create must throw, and the header must not be left
        ' behind either.
        Sql("DROP TABLE LON_tDefaultersDetl")
        Assert.ThrowsAny(Of Exception)(Function() Run("evOprtnTag=NC"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tDefaultersList"))
    End Sub
End Class
