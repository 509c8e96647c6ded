Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' The constructor seeds the account, customers and employment rows for each test.
''' </summary>
Public Class GuarDetlTests
    Inherits ScreenTest

    Private Shared Function Screen() As OM_GuarDetl
        Return New OM_GuarDetl With {.ScrXmlSchema = "LON_tGuarDetl.xml", .ScrXmlCaption = "LON_tGuarDetl_Caption.xml"}
    End Function

    ''' <summary>The grid of guarantors: each "GuarID:Worth".</summary>
    Private Shared Function Grid(ByVal ParamArray guars() As String) As String
        ' Each "GuarID:Worth" is split on the colon and the id goes into both GuarID and CusID, so
        ' "C2:650000" gives guarantor C2 worth 650000; a string without a colon makes index 1
        ' throw.
        Return "<NewDataSet>" & String.Concat(guars.Select(Function(g) $"<ITEMDET GuarID=""{g.Split(":"c)(0)}"" CusID=""{g.Split(":"c)(0)}"" MemLName=""Guarantor"" " &
            $"Dateofvalue=""2026-12-01"" CurrentWorth=""{g.Split(":"c)(1)}"" SurityType=""Personal"" GuaridExists=""N"" GrdRecStatus=""I"" />")) & "</NewDataSet>"
    End Function

    ''' <summary>The screen of account A1 with the grid given, a customer in the entry fields and HDU_PK_ID pk.</summary>
    Private Shared Function Guar(Optional ByVal grd As String = Nothing, Optional ByVal pk As String = "", Optional ByVal cus As String = "", Optional ByVal guarId As String = "") As String()()
        ' Nothing as grd gives one guarantor C2 worth 500000; an empty string is kept, because If
        ' replaces only Nothing, and sends an empty grid column for fetches.
        Return {New String() {"Lon_tguaracctlink", "BrID=001", "PrdID=HL", "AcctID=A1", "DBrID=", "DPrdID=", "DAcctID="},
                New String() {"LON_tGuarDetl", "GuarID=" & guarId, "CusBr=001", "Dateofvalue=", "CurrentWorth=", "SurityType="},
                New String() {"CUS_tCusMst", "CusID=" & cus, "MemLName=", "Occupation=", "YrsinService="}, New String() {"SAM_tAddDetl", "ADDRESS="},
                New String() {"LON_tInstEnt", "AcctLevelAdd=N"},
                New String() {"TBLCONTROL", "GrdGuarDetl_GrdXml=" & If(grd, Grid("C2:500000")), "OprBrID=", "AddressRdOnly=", "BusnsDt=", "GuaridExists=N"},
                New String() {"TBLOMTASK", "CTLID=", "ENABLE=", "VISIBLE=", "READONLY=", "ROWHIDE=", "CLEARCTL=", "FOCUSTOCTRL="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Private Shared Function Run(ByVal env As String, ByVal tables()() As String) As String()
        ' Routes by tag the same way as the demand screens: one-letter NMUVHG tags fetch, D
        ' deletes, and every other tag sets.
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req(env, tables)
        If tag = "D" Then Return Screen().FnDeleteFrmDB(xml)
        Return If("NMUVHG".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml), Screen().FnSetToDB(xml, "N"))
    End Function

    Public Sub New()
        ' C1 is A1's borrower, which is why C1 is refused as a guarantor in the customer event.
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, CusID, MemLName) VALUES ('001', 'HL', 'A1', 'C1', 'Asha Rao')")
        Sql("INSERT INTO CUS_tCusMst (CusID, AccountName) VALUES ('C1', 'Asha Rao'), ('C2', 'Ravi Iyer'), ('C3', 'Meena')")
        ' C3's employment row is in branch 002 with blank occupation and years, unlike C2's in
        ' 001.
        Sql("INSERT INTO CUS_tCusEmpDetl (CusID, BrID, Occupation, YrsinService) VALUES ('C1', '001', 'Teacher', '9'), ('C2', '001', 'Clerk', '4'), ('C3', '002', '', '')")
    End Sub

    ''' <summary>Guarantor C2 of account A1, created and approved by a checker.</summary>
    Private Shared Sub Approved()
        ' The default user queues C2 and U2 approves it.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Guar())(1)))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Guar())(1)))
    End Sub

    <Fact>
    Public Sub InitPageTakesBranchAndDateFromEnvironment()
        ' The branch comes from evBrId and the business date through the environment, since the
        ' request holds none; the answer disables the guarantor id with GuarIdDisable.
        Dim r = Screen().FnInitPage(Req("evBrId=042", Guar()))
        Assert.Equal("042", Field(r(1), "OprBrID"))
        Assert.Equal("15/12/2026", Field(r(1), "BusnsDt"))
        Assert.Equal("GuarIdDisable", Field(r(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub NewShowsAccountNames()
        Sql("INSERT INTO LON_tPrdMst VALUES ('HL', 'Housing loan')")
        ' DPrdID gets the product description and DAcctID the account holder's name, and focus
        ' goes to TXTGuarID.
        Dim r = Run("evOprtnTag=N", Guar())
        Assert.Equal("-1", r(0))
        Assert.Equal("Housing loan", Field(r(1), "DPrdID"))
        Assert.Equal("Asha Rao", Field(r(1), "DAcctID"))
        Assert.Equal("TXTGuarID", Field(r(1), "CTLID"))
    End Sub

    <Fact>
    Public Sub NewWithoutAccountNameColumnsShowsAccountNames()
        Sql("INSERT INTO LON_tPrdMst VALUES ('HL', 'Housing loan')")
        ' Removes the DBrID, DPrdID and DAcctID columns from the link row; the names are still
        ' returned.
        Dim tables = Guar().Select(Function(t) If(t(0) = "Lon_tguaracctlink", New String() {t(0), "BrID=001", "PrdID=HL", "AcctID=A1"}, t)).ToArray()
        Dim r = Run("evOprtnTag=N", tables)
        Assert.Equal("-1", r(0))
        Assert.Equal("Asha Rao", Field(r(1), "DAcctID"))
    End Sub

    <Fact>
    Public Sub CreateIsQueuedAndApprovalWritesGuarantorsAndHistory()
        ' The create waits unapproved; approval by U2 sets Approved Y, stores the 500000 worth and
        ' writes one history row.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Guar())(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM LON_tGuarAcctLink WHERE GuarID = 'C2'"))
        Run("evOprtnTag=A;evUsrId=U2", Guar())
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tGuarAcctLink WHERE GuarID = 'C2'"))
        Assert.Equal("500000", Sql("SELECT CurrentWorth FROM LON_tGuarDetl WHERE GuarID = 'C2'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tGuarAcctLink_H"))
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnGuarantors()
        ' Approval by the maker answers 0 and leaves the link unapproved.
        Run("evOprtnTag=NC", Guar())
        Assert.Equal("0", Run("evOprtnTag=A", Guar())(0))
        Assert.Equal("N", Sql("SELECT Approved FROM LON_tGuarAcctLink WHERE GuarID = 'C2'"))
    End Sub

    <Fact>
    Public Sub CreateWithoutGuarantorIsRefusedWithV017()
        ' An empty grid is refused with V017 and no link row.
        Dim r = Run("evOprtnTag=NC", Guar("<NewDataSet />"))
        Assert.Equal("V017", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tGuarAcctLink"))
    End Sub

    <Fact>
    Public Sub ModifyShowsGuarantorsWithTheirAddresses()
        Approved()
        ' C2's address row with purpose CUS is joined into the grid that M returns, along with his
        ' name.
        Sql("INSERT INTO SAM_tAddDetl (PURPOSE, ID, ADDTYPE, ADDDETL) VALUES ('CUS', 'C2', '1', 'Park St')")
        Dim m = Run("evOprtnTag=M", Guar(""))
        Assert.Contains("Ravi Iyer", Field(m(1), "GrdGuarDetl_GrdXml"))
        Assert.Contains("Park St", Field(m(1), "GrdGuarDetl_GrdXml"))
        Assert.Equal("N", Field(m(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub ChangeOnDirectMenuIsApprovedAtOnce()
        Approved()
        ' On M02 C2's new worth and the added C3 are written and approved at once.
        Run("evOprtnTag=MC;evMnuId=M02", Guar(Grid("C2:650000", "C3:100")))
        Assert.Equal("650000", Sql("SELECT CurrentWorth FROM LON_tGuarDetl WHERE GuarID = 'C2'"))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tGuarAcctLink WHERE GuarID = 'C3'"))
    End Sub

    <Fact>
    Public Sub ChangeOnApprovalMenuIsQueuedAndModifyShowsIt()
        Approved()
        ' A queued change answers P001 on this screen; M shows the pending worth, and after
        ' approval the history holds a second entry, so MAX(HistNo) is 2.
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC", Guar(Grid("C2:650000")))(1)))
        Assert.Contains("650000", Field(Run("evOprtnTag=M", Guar(""))(1), "GrdGuarDetl_GrdXml"))
        Run("evOprtnTag=A;evUsrId=U2", Guar())
        Assert.Equal("2", Sql("SELECT MAX(HistNo) FROM LON_tGuarAcctLink_H"))
    End Sub

    <Fact>
    Public Sub PendingEntryIsFetchedByItsKey()
        Run("evOprtnTag=NC", Guar())
        ' U with pk 1 fetches the queued grid.
        Assert.Contains("C2", Field(Run("evOprtnTag=U", Guar(pk:="1"))(1), "GrdGuarDetl_GrdXml"))
    End Sub

    <Fact>
    Public Sub ViewShowsGuarantors()
        Approved()
        ' View returns the approved guarantors inside the grid column.
        Dim v = Run("evOprtnTag=V", Guar(""))
        Assert.Equal("-1", v(0))
        Assert.Contains("Ravi Iyer", Field(v(1), "GrdGuarDetl_GrdXml"))
    End Sub

    <Fact>
    Public Sub ViewOfAccountWithoutGuarantorsGivesV017()
        ' With nothing approved View answers V017.
        Assert.Equal("V017", Codes(Run("evOprtnTag=V", Guar(""))(1)))
    End Sub

    <Fact>
    Public Sub HistoryShowsEarlierGuarantors()
        Approved()
        ' The direct change leaves only C3; history with pk 1 shows the earlier C2 without C3.
        Run("evOprtnTag=MC;evMnuId=M02", Guar(Grid("C3:100")))
        Dim h = Run("evOprtnTag=H", Guar("", pk:="1"))
        Assert.Contains("C2", Field(h(1), "GrdGuarDetl_GrdXml"))
        Assert.DoesNotContain("C3", Field(h(1), "GrdGuarDetl_GrdXml"))
    End Sub

    <Fact>
    Public Sub RejectMarksGuarantorsRejected()
        Run("evOprtnTag=NC", Guar())
        ' Rejection marks both the link's SendToEdit and the queue Status R.
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Guar())(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tGuarAcctLink"))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedAndUpdated()
        ' NF and GF save and replace the draft; GC without M02 queues it with P006 and the draft
        ' row is removed.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Guar(Grid("C2:1")))(1)))
        Assert.Contains("C2", Field(Run("evOprtnTag=G", Guar("", pk:="1"))(1), "GrdGuarDetl_GrdXml"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Guar(Grid("C2:2"), pk:="1"))(1)))
        Assert.Equal("P006", Codes(Run("evOprtnTag=GC", Guar(Grid("C2:2"), pk:="1"))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesGuarantorFromAccount()
        Approved()
        ' Delete answers P002 and removes the account's link rows.
        Assert.Equal("P002", Codes(Run("evOprtnTag=D", Guar())(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tGuarAcctLink"))
    End Sub

    <Fact>
    Public Sub CustomerEventFillsGuarantorAndRefusesBorrower()
        ' C2 fills name and guarantor id; C1, the borrower, answers V025; C3 answers V023.
        Dim r() As String = Screen().FnCallFrmUIEvent(Req("", Guar(cus:="C2")), "TXTCusID", "onchange")
        Assert.Equal("Ravi Iyer", Field(r(1), "MemLName"))
        Assert.Equal("C2", Field(r(1), "GuarID"))
        Assert.Equal("V025", Codes(Screen().FnCallFrmUIEvent(Req("", Guar(cus:="C1")), "TXTCusID", "onchange")(1)))
        Assert.Equal("V023", Codes(Screen().FnCallFrmUIEvent(Req("", Guar(cus:="C3")), "TXTCusID", "onchange")(1)))
    End Sub

    <Fact>
    Public Sub GuarantorEventFillsHisDetails()
        Approved()
        ' After approval, the TXTGuarID event fills occupation from C2's employment row and surety
        ' type from his stored guarantor details.
        Dim r() As String = Screen().FnCallFrmUIEvent(Req("", Guar(guarId:="C2")), "TXTGuarID", "onchange")
        Assert.Equal("Clerk", Field(r(1), "Occupation"))
        Assert.Equal("Personal", Field(r(1), "SurityType"))
    End Sub

    <Fact>
    Public Sub AccountLevelAddressUnlocksAddress()
        ' Swaps in a LON_tInstEnt row with AcctLevelAdd Y, and the onclick event answers
        ' AddressRdOnly N.
        Dim xml = Req("", Guar().Select(Function(t) If(t(0) = "LON_tInstEnt", New String() {t(0), "AcctLevelAdd=Y"}, t)).ToArray())
        Assert.Equal("N", Field(Screen().FnCallFrmUIEvent(xml, "CHKAcctLevelAdd", "onclick")(1), "AddressRdOnly"))
    End Sub

    <Fact>
    Public Sub ListItemsAreApprovedGuarantors()
        Approved()
        ' The Guarantor list gives the approved guarantor's name as ItemDesc.
        Assert.Equal("Ravi Iyer", Field(Screen().FnRtnListItem("Guarantor", Req("", Guar())), "ItemDesc"))
    End Sub
End Class
