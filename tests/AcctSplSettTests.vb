Imports WELNONO.OM_LOANS
Imports Xunit

Public Class AcctSplSettTests
    Inherits LoanScreenTest

    Protected Overrides Function Screen() As Object
        ' The caption file is the loan-entry caption, not one named after this screen.
        Return New OM_AcctSplSett With {.ScrXmlSchema = "LON_tAcctSplSett.xml", .ScrXmlCaption = "LON_tInstEnt_Caption.xml"}
    End Function

    ''' <summary>The screen's tables: the account, a balance, a waiver of interest in the grid, and the task row.</summary>
    Private Shared Function Sett(Optional ByVal acct As String = "A1", Optional ByVal waiver As String = "1500.50", Optional ByVal pk As String = "") As String()()
        ' The account is the only thing that varies across these tables, apart from the grid; it
        ' appears again in LON_tCollatAcctLink so both stay on the same account. The grid has one
        ' INT waiver row with status N.
        Return {New String() {"LON_tInstEnt", "BrID=001", "PrdID=P1", "AcctID=" & acct, "DBrID=", "DPrdId="},
                New String() {"LON_tLnAcctBaln", "BalnType=INT", "BalnAmt=4000"},
                New String() {"TBLCONTROL", "OprBrID=001", "AcctName=Asha", "GrdAcctSplDetl_GrdXml=<ROOT><ITEMDET BalnType=""INT"" WaiverAmt=""" & waiver & """ GrdRecStatus=""N"" /></ROOT>"},
                New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk},
                New String() {"LON_tCollatAcctLink", "BrID=001", "PrdID=P1", "AcctID=" & acct},
                New String() {"TBLOMTASK", "CTLID=", "ENABLE=", "VISIBLE=", "READONLY=", "ROWHIDE=", "CLEARCTL=", "FOCUSTOCTRL="}}
    End Function

    Protected Overrides Function Sample() As String()()
        Return Sett()
    End Function

    Public Sub New()
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, MemLName) VALUES ('001', 'P1', 'A1', 'Asha')")
        Sql("INSERT INTO SAM_tBrMst VALUES ('001', 'Main branch')")
        Sql("INSERT INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('P1', 'Home loan')")
        ' An INT balance of 4000, which a New fetch returns as BalnAmt.
        Sql("INSERT INTO LON_tLnAcctBaln VALUES ('001', 'P1', 'A1', 'INT', '4000')")
    End Sub

    ''' <summary>Enters a settlement and has another user approve it.</summary>
    Private Sub Approved(Optional ByVal waiver As String = "1500.50")
        ' The maker creates with the given waiver and U2 approves with the default request, so
        ' only the maker's waiver decides what is stored.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Sett(waiver:=waiver))(1)))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Sett())(1)))
    End Sub

    <Fact>
    Public Sub NewShowsAccountBalancesAndNames()
        Dim r = Run("evOprtnTag=N", Sett())
        Assert.Equal("-1", r(0))
        Assert.Equal("4000", Field(r(1), "BalnAmt"))
        Assert.Equal("Home loan", Field(r(1), "DPrdID"))
        Assert.Equal("Asha", Field(r(1), "DAcctID"))
        ' A New fetch also returns a task row for the grid's add button.
        Assert.Equal("btnAddToGRDGrdAcctSplDetl", Field(r(1), "CTLID"))
    End Sub

    <Fact>
    Public Sub NewForUnknownAccountGivesV023()
        ' ZZ has no LON_tInstEnt row, so the fetch answers 0 with V023.
        Dim r = Run("evOprtnTag=N", Sett("ZZ"))
        Assert.Equal("0", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CreateWaitsForApprovalAndIsShownPending()
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Sett())(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM LON_tAcctSplSett"))
        ' A waiting settlement marks the account with PendTxn 1; approval sets it back to 0.
        Assert.Equal("1", Sql("SELECT PendTxn FROM LON_tInstEnt"))
        Assert.Equal("Y", Field(Run("evOprtnTag=M", Sett())(1), "evRecModifiedStatus"))
        ' The waiver is stored as a number, so 1500.50 comes back as 1500.5.
        Assert.Contains("1500.5", Field(Run("evOprtnTag=U", Sett(pk:="1"))(1), "GrdAcctSplDetl_GrdXml"))
    End Sub

    <Fact>
    Public Sub FetchFromAnotherBranchWhileSettlementWaitsGivesP010()
        Run("evOprtnTag=NC", Sett())
        ' Fetching from branch 002 while the settlement waits answers P010 but still fills the
        ' product description.
        Dim r = Run("evOprtnTag=M;evBrId=002", Sett())
        Assert.Equal("P010", Codes(r(1)))
        Assert.Equal("Home loan", Field(r(1), "DPrdID"))
    End Sub

    <Fact>
    Public Sub ApproveWritesWaiversAndHistory()
        Approved()
        Assert.Equal("1500.5", Sql("SELECT WaiverAmt FROM LON_tAcctSplDetl WHERE BalnType = 'INT'"))
        ' Approval dates the waiver rows with the business date, written with slashes.
        Assert.Equal("15/12/2026", Sql("SELECT BusnDt FROM LON_tAcctSplDetl"))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tAcctSplSett"))
        Assert.Equal("0", Sql("SELECT PendTxn FROM LON_tInstEnt"))
        Assert.Contains("1500.5", Field(Run("evOprtnTag=H", Sett(pk:="1"))(1), "GrdAcctSplDetl_GrdXml"))
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnSettlement()
        Run("evOprtnTag=NC", Sett())
        Assert.Equal("V040", Codes(Run("evOprtnTag=A", Sett())(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tAcctSplDetl"))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuIsWrittenAtOnce()
        Assert.Equal("P020", Codes(Run("evOprtnTag=NC;evMnuId=M02", Sett())(1)))
        ' On menu M02 the settlement is approved by AUTO and no FRW_tUnAuth entry is made.
        Assert.Equal("AUTO", Sql("SELECT LstApprvdBy FROM LON_tAcctSplSett"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ChangeIsQueuedThenViewedOnceApproved()
        Approved()
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC", Sett(waiver:="900"))(1)))
        Assert.Equal("Y", Sql("SELECT SendToEdit FROM LON_tAcctSplSett"))
        ' The approver sends the default 1500.50, yet view then shows 900, so approval applies the
        ' queued change.
        Run("evOprtnTag=A;evUsrId=U2", Sett())
        Dim v = Run("evOprtnTag=V", Sett())
        Assert.Equal("-1", v(0))
        Assert.Contains("WaiverAmt=""900""", Field(v(1), "GrdAcctSplDetl_GrdXml"))
    End Sub

    <Fact>
    Public Sub ViewWithoutSettlementGivesV023()
        Assert.Equal("V023", Codes(Run("evOprtnTag=V", Sett())(1)))
    End Sub

    <Fact>
    Public Sub RejectMarksSettlementRejected()
        Run("evOprtnTag=NC", Sett())
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Sett())(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tAcctSplSett"))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedAndUpdated()
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Sett(waiver:="10"))(1)))
        Assert.Contains("10", Field(Run("evOprtnTag=G", Sett(pk:="1"))(1), "GrdAcctSplDetl_GrdXml"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Sett(waiver:="20", pk:="1"))(1)))
        Assert.Contains("WaiverAmt=""20""", Sql("SELECT ScrXml FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesSettlement()
        Approved()
        Assert.Equal("P002", Codes(Run("evOprtnTag=D", Sett())(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tAcctSplSett"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tAcctSplDetl"))
    End Sub

    <Fact>
    Public Sub DeleteOfAccountWithoutSettlementReportsFailure()
        Dim r = Run("evOprtnTag=D", Sett())
        Assert.Equal("0", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub DeleteOfPendingSettlementOfUnknownAccountGivesV099()
        ' A pending settlement for ZZ, which has no LON_tInstEnt row: delete answers V099 and the
        ' row remains.
        Sql("INSERT INTO LON_tAcctSplSett (BrID, PrdID, AcctID, SendToEdit) VALUES ('001', 'P1', 'ZZ', 'Y')")
        Assert.Equal("V099", Codes(Run("evOprtnTag=D", Sett("ZZ"))(1)))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tAcctSplSett"))
    End Sub

    <Fact>
    Public Sub UIEventReadsAnUnnamedFieldThatNoScreenHas()
        ' Raising the add button's click event throws ArgumentException instead of returning a
        ' result.
        Assert.Throws(Of ArgumentException)(Function() Screen().FnCallFrmUIEvent(Req("", Sett()), "btnAddToGRDGrdAcctSplDetl", "onclick"))
    End Sub
End Class
