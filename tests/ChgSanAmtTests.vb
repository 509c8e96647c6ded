Imports WELNONO.OM_LOANS
Imports Xunit

Public Class ChgSanAmtTests
    Inherits ScreenTest

    Private Shared Function Screen() As OM_ChgSanAmt
        Return New OM_ChgSanAmt With {.ScrXmlSchema = "ChgSanAmt.xml", .ScrXmlCaption = "ChgSanAmt_Caption.xml"}
    End Function

    ''' <summary>
    ''' The default amount of 90000 differs from the seeded 50000, so every test can tell a written
    ''' change from the stored value. The deposit fields are left blank for the screen to fill.
    ''' </summary>
    Private Shared Function Acct(Optional ByVal acctID As String = "A1", Optional ByVal amt As String = "90000", Optional ByVal pk As String = "") As String()()
        Return {New String() {"LON_tInstEnt", "BrID=001", "PrdID=P1", "AcctID=" & acctID, "SanctionAmt=" & amt, "Remarks=Raised", "OpeningDt=", "ExpiryDt=", "LstApprvdDt=",
                    "TXTmatamt=", "TXTCLSAMT=", "TXTINTAMT=", "TXTTDSAMT=", "LBLDOCID=", "LBLREQID="},
                New String() {"TBLCONTROL", "OprBrID=001"}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Private Shared Function Run(ByVal env As String, Optional ByVal tables()() As String = Nothing) As String()
        Dim xml As String = Req(env, If(tables, Acct()))
        ' Same routing as ChgAccStatusTests without the delete branch. Here FnSetToDB receives the
        ' string "False" where the other screens get "N".
        Return If(env.Contains("C") OrElse env.Contains("=A") OrElse env.Contains("=R"), Screen().FnSetToDB(xml, "False"), Screen().FnFetchFrmDB(xml, False))
    End Function

    ''' <summary>
    ''' Seeds account A1 with sanction 50000, maturity amount 120000 and document D7, and nothing
    ''' pending.
    ''' </summary>
    Public Sub New()
        Sql("INSERT INTO SAM_tBrMst VALUES ('001', 'Main')")
        Sql("INSERT INTO LON_tPrdMst VALUES ('P1', 'Loan against deposit')")
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, SanctionAmt, OpeningDt, MatAmt, DocID, SendToEdit) VALUES ('001', 'P1', 'A1', '50000', '01/04/2026', '120000', 'D7', 'N')")
    End Sub

    <Fact>
    Public Sub InitPageTakesBranch()
        Assert.Equal("042", Field(Screen().FnInitPage(Req("evBrId=042", Acct("")), False)(1), "BrID"))
    End Sub

    <Fact>
    Public Sub ModifyFetchShowsSanctionAndDepositDetails()
        Dim r = Run("evOprtnTag=M")
        Assert.Equal("-1", r(0))
        Assert.Equal("50000", Field(r(1), "SanctionAmt"))
        ' TXTmatamt is sent blank and must come back filled from the stored maturity amount of
        ' 120000.
        Assert.Equal("120000", Field(r(1), "TXTmatamt"))
        Assert.Equal("Loan against deposit", Field(r(1), "DPrdID"))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesAtOnceWithHistory()
        Dim r = Run("evOprtnTag=MC;evMnuId=M02")
        Assert.Equal("-1", r(0))
        Assert.Equal("P001", Codes(r(1)))
        ' A direct change writes amount and remarks with SendToEdit N. History key 1 then holds
        ' the new 90000.
        Assert.Equal("90000|Raised|N", Sql("SELECT SanctionAmt || '|' || Remarks || '|' || SendToEdit FROM LON_tInstEnt"))
        Assert.Equal("90000", Field(Run("evOprtnTag=H", Acct(pk:="1"))(1), "SanctionAmt"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsUntilApproved()
        ' The queued change keeps 50000 with SendToEdit Y while U with key 1 shows 90000. Approval
        ' by U2 writes it and resets the flag.
        Run("evOprtnTag=MC")
        Assert.Equal("50000|Y", Sql("SELECT SanctionAmt || '|' || SendToEdit FROM LON_tInstEnt"))
        Assert.Equal("90000", Field(Run("evOprtnTag=U", Acct(amt:="", pk:="1"))(1), "SanctionAmt"))
        Dim r = Run("evOprtnTag=A;evUsrId=U2")
        Assert.Equal("P003", Codes(r(1)))
        Assert.Equal("90000|N", Sql("SELECT SanctionAmt || '|' || SendToEdit FROM LON_tInstEnt"))
    End Sub

    <Fact>
    Public Sub RejectMarksAccountRejected()
        Run("evOprtnTag=MC")
        ' Reject keeps the stored 50000 and marks SendToEdit R.
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2")(1)))
        Assert.Equal("50000|R", Sql("SELECT SanctionAmt || '|' || SendToEdit FROM LON_tInstEnt"))
    End Sub

    <Fact>
    Public Sub ViewShowsStoredSanction()
        Dim r = Run("evOprtnTag=V")
        Assert.Equal("-1", r(0))
        Assert.Equal("50000", Field(r(1), "SanctionAmt"))
    End Sub

    <Fact>
    Public Sub DeleteAndUIEventGiveScreenBack()
        ' Delete is called directly because Run has no delete branch, and it answers "-1". The UI
        ' event hands back the submitted amount.
        Assert.Equal("-1", Screen().FnDeleteFrmDB(Req("evOprtnTag=D", Acct()), False)(0))
        Assert.Equal("90000", Field(Screen().FnCallFrmUIEvent(Req("", Acct()), "TXTSanctionAmt", "TextChanged", False)(1), "SanctionAmt"))
    End Sub

    <Fact>
    Public Sub ListItemsGiveProducts()
        Assert.Contains("<ItemCode>P1</ItemCode>", Screen().FnRtnListItem("LoanProduct", Req("", Acct())))
    End Sub

    <Fact>
    Public Sub UnknownAccountIsRefusedByBusinessRule()
        Dim r = Run("evOprtnTag=MC;evMnuId=M02", Acct("A9"))
        Assert.Equal("V023", Codes(r(1)))
        ' Unknown account A9 is refused with V023 before any history row is written.
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tInstEnt_H"))
    End Sub

    <Fact>
    Public Sub ChangeRefusedByBusinessRuleReportsFailure()
        Assert.Equal("0", Run("evOprtnTag=MC;evMnuId=M02", Acct("A9"))(0))
    End Sub

    <Fact>
    Public Sub ApproveWithNothingPendingAfterViewOnSameScreenIsRefused()
        ' One instance is used for both calls: a view by U2 and then an approval with nothing
        ' queued, which must answer "0" with P014.
        Dim s = Screen()
        Assert.Equal("-1", s.FnFetchFrmDB(Req("evOprtnTag=V;evUsrId=U2", Acct()), False)(0))
        Dim r = s.FnSetToDB(Req("evOprtnTag=A;evUsrId=U2", Acct()), "False")
        Assert.Equal("0", r(0))
        Assert.Equal("P014", Codes(r(1)))
    End Sub
End Class
