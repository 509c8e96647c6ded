Imports WELNONO.OM_LOANS
Imports Xunit

Public Class ChgAccStatusTests
    Inherits ScreenTest

    Private Shared Function Screen() As OM_ChgAccStatus
        Return New OM_ChgAccStatus With {.ScrXmlSchema = "ChgAccStatus.xml", .ScrXmlCaption = "ChgAccStatus_Caption.xml"}
    End Function

    ''' <summary>
    ''' Request for one account. Freezed and FreezedDt carry the new status, while TBLCONTROL
    ''' carries the previous status and date that unfreezing restores.
    ''' </summary>
    Private Shared Function Acct(Optional ByVal acctID As String = "A1", Optional ByVal freezed As String = "Y", Optional ByVal pk As String = "", Optional ByVal prev As String = "N") As String()()
        Return {New String() {"LON_tInstEnt", "BrID=001", "PrdID=P1", "AcctID=" & acctID, "MemLName=Rao", "Freezed=" & freezed, "FreezedDt=15/12/2026"},
                New String() {"TBLCONTROL", "OpBrid=001", "MnuId=", "PrevStatus=" & prev, "PrevDate=01/12/2026"}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Private Shared Function Run(ByVal env As String, Optional ByVal tables()() As String = Nothing) As String()
        ' Every request runs under job role CLERK, and default tables are used when a test passes
        ' none.
        Dim xml As String = Req("evJobRole=CLERK;" & env, If(tables, Acct()))
        ' Routing looks at env before the CLERK prefix is added, so the C in CLERK cannot send
        ' every call to FnSetToDB. A D tag goes to delete, and any "C", "=A" or "=R" goes to
        ' FnSetToDB.
        If env.Contains("evOprtnTag=D") Then Return Screen().FnDeleteFrmDB(xml, False)
        Return If(env.Contains("C") OrElse env.Contains("=A") OrElse env.Contains("=R"), Screen().FnSetToDB(xml, "N"), Screen().FnFetchFrmDB(xml, False))
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with branch 001, product P1,
    ''' customer C1 and account A1 unfrozen with SendToEdit N.
    ''' </summary>
    Public Sub New()
        Sql("INSERT INTO SAM_tBrMst VALUES ('001', 'Main')")
        Sql("INSERT INTO LON_tPrdMst VALUES ('P1', 'Gold loan')")
        Sql("INSERT INTO CUS_tCusMst VALUES ('C1', 'Rao')")
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, CusID, MemLName, Freezed, FreezedDt, SendToEdit) VALUES ('001', 'P1', 'A1', 'C1', 'Rao', 'N', '', 'N')")
    End Sub

    <Fact>
    Public Sub InitPageTakesBranchAndMenu()
        ' Init takes BrID from evBrId and sets MnuId to M01.
        Dim r = Screen().FnInitPage(Req("evBrId=042", Acct("")), False)
        Assert.Equal("042", Field(r(1), "BrID"))
        Assert.Equal("M01", Field(r(1), "MnuId"))
    End Sub

    <Fact>
    Public Sub ModifyFetchShowsStatusAndNames()
        Dim r = Run("evOprtnTag=M")
        Assert.Equal("-1", r(0))
        Assert.Equal("N", Field(r(1), "PrevStatus"))
        Assert.Equal("Gold loan", Field(r(1), "DPrdID"))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuFreezesAtOnce()
        Dim r = Run("evOprtnTag=MC;evMnuId=M02")
        Assert.Equal("-1", r(0))
        Assert.Equal("P001", Codes(r(1)))
        ' A direct change writes the freeze flag and the request's FreezedDt together and leaves
        ' SendToEdit at N.
        Assert.Equal("Y|15/12/2026|N", Sql("SELECT Freezed || '|' || FreezedDt || '|' || SendToEdit FROM LON_tInstEnt"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsThenApproveWritesAndKeepsHistory()
        ' On the approval menu the account stays unfrozen with SendToEdit Y. Approval by U2
        ' applies the freeze and clears the flag, and H with key 1 shows the frozen version.
        Run("evOprtnTag=MC")
        Assert.Equal("N|Y", Sql("SELECT Freezed || '|' || SendToEdit FROM LON_tInstEnt"))
        Dim r = Run("evOprtnTag=A;evUsrId=U2")
        Assert.Equal("-1", r(0))
        Assert.Equal("P003", Codes(r(1)))
        Assert.Equal("Y|N", Sql("SELECT Freezed || '|' || SendToEdit FROM LON_tInstEnt"))
        Assert.Equal("Y", Field(Run("evOprtnTag=H", Acct(pk:="1"))(1), "Freezed"))
    End Sub

    <Fact>
    Public Sub ApproveByMakerIsRefusedWithV040()
        Run("evOprtnTag=MC")
        ' Approval without evUsrId, by the same user who made the change, is refused with V040,
        ' and the account stays unfrozen.
        Dim r = Run("evOprtnTag=A")
        Assert.Equal("V040", Codes(r(1)))
        Assert.Equal("N", Sql("SELECT Freezed FROM LON_tInstEnt"))
    End Sub

    <Fact>
    Public Sub RejectMarksAccountRejected()
        Run("evOprtnTag=MC")
        Dim r = Run("evOprtnTag=R;evUsrId=U2")
        Assert.Equal("-1", r(0))
        Assert.Equal("P004", Codes(r(1)))
        Assert.Equal("N|R", Sql("SELECT Freezed || '|' || SendToEdit FROM LON_tInstEnt"))
    End Sub

    <Fact>
    Public Sub ModifyFetchFromAnotherBranchWhileChangeWaitsGivesP009()
        Run("evOprtnTag=MC")
        ' A modify fetch from branch 002 while the change waits is expected to report P009.
        Assert.Equal("P009", Codes(Run("evOprtnTag=M;evBrId=002")(1)))
    End Sub

    <Fact>
    Public Sub PendingEntryIsShownByItsKey()
        Run("evOprtnTag=MC")
        ' The key is read from FRW_tUnAuth rather than assumed. Freezed is sent blank, so the "Y"
        ' must come from the pending entry, and evRecModifiedStatus reports that a change is
        ' waiting.
        Dim r = Run("evOprtnTag=U", Acct(freezed:="", pk:=Sql("SELECT PkID FROM FRW_tUnAuth")))
        Assert.Equal("-1", r(0))
        Assert.Equal("Y", Field(r(1), "Freezed"))
        Assert.Equal("Y", Field(r(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub ViewShowsStoredStatus()
        Dim r = Run("evOprtnTag=V")
        Assert.Equal("-1", r(0))
        Assert.Equal("N", Field(r(1), "Freezed"))
    End Sub

    <Fact>
    Public Sub DeleteDropsPendingChange()
        Run("evOprtnTag=MC")
        ' Delete drops the pending change with P002, leaves FRW_tUnAuth empty and sets SendToEdit
        ' back to N.
        Dim r = Run("evOprtnTag=D")
        Assert.Equal("P002", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
        Assert.Equal("N", Sql("SELECT SendToEdit FROM LON_tInstEnt"))
    End Sub

    <Fact>
    Public Sub DeleteOfUnknownAccountReportsFailure()
        Dim r = Run("evOprtnTag=D", Acct("A9"))
        Assert.Equal("0", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub FreezingSetsBusinessDateAndUnfreezingBackRestoresPrevious()
        ' Clicking with Freezed "Y" takes FreezedDt from evBusnsDt. Clicking with "N" restores
        ' PrevDate from TBLCONTROL.
        Assert.Equal("15/12/2026", Field(Screen().FnCallFrmUIEvent(Req("evBusnsDt=15/12/2026", Acct(freezed:="Y")), "CHKFreezed", "Click", False)(1), "FreezedDt"))
        Assert.Equal("01/12/2026", Field(Screen().FnCallFrmUIEvent(Req("", Acct(freezed:="N")), "CHKFreezed", "Click", False)(1), "FreezedDt"))
    End Sub

    <Fact>
    Public Sub ListItemsGiveProducts()
        Assert.Contains("<ItemCode>P1</ItemCode>", Screen().FnRtnListItem("LoanProduct", Req("", Acct())))
    End Sub

    <Fact>
    Public Sub UnknownAccountIsRefusedWithV023()
        Dim r = Run("evOprtnTag=MC;evMnuId=M02", Acct("A9"))
        Assert.Equal("V023", Codes(r(1)))
        ' The refusal text names the account number field.
        Assert.Contains("Account number", r(1))
    End Sub

    <Fact>
    Public Sub BlankAccountOnModifyFetchGivesV017()
        ' A blank account on a modify fetch answers status "1" with V017, while a failed delete
        ' answers "0".
        Dim r = Run("evOprtnTag=M", Acct(""))
        Assert.Equal("1", r(0))
        Assert.Equal("V017", Codes(r(1)))
    End Sub
End Class
