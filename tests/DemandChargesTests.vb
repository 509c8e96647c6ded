Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>The jobs of OM_DemandCharges: those of DemandScreenTest and its own.</summary>
Public Class DemandChargesTests
    Inherits DemandScreenTest

    ''' <summary>
    ''' Returned as Object for the tests that DemandScreenTest shares.
    ''' </summary>
    Protected Overrides Function Screen() As Object
        Return New OM_DemandCharges With {.ScrXmlSchema = "DemandCharges.xml", .ScrXmlCaption = "Demand_Caption.xml"}
    End Function

    ''' <summary>
    ''' The TBLCONTROL field that holds this screen's grid.
    ''' </summary>
    Protected Overrides ReadOnly Property GridCol As String = "DemandCharges_GrdXml"

    ''' <summary>
    ''' hdr is the DemandHdrID shown on the screen; pk fills HDU_PK_ID for fetches by key.
    ''' </summary>
    Protected Overrides Function Demand(ByVal hdr As String, Optional ByVal grd As String = "", Optional ByVal acct As String = "A1", Optional ByVal charge As String = "C1",
                                        Optional ByVal optn As String = "", Optional ByVal pk As String = "") As String()()
        Return {New String() {"LON_tDemandHdr", "DemandHdrID=" & hdr, "BrID=001", "PrdID=P1", "AcctID=" & acct, "BusnDt=15/12/2026"},
                New String() {"LON_tDemandDet", "ChargeID=" & charge, "OptnType=" & optn, "OptnTypeID=", "DemAmt=0"},
                New String() {"TBLCONTROL", "Opbrid=001", "ChrgID=" & charge, "DemandCharges_GrdXml=" & grd},
                New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk},
                New String() {"TBLOMTASK", "CTLID=", "ENABLE=", "VISIBLE=", "READONLY=", "ROWHIDE=", "CLEARCTL=", "FOCUSTOCTRL="}}
    End Function

    <Fact>
    Public Sub InitPageTakesBranchAndBusinessDateFromEnvironment()
        ' Both BrID and Opbrid must take 042 from evBrId, even though the request fills BrID with
        ' 001.
        Dim r As String() = Screen().FnInitPage(Req("evBrId=042", Demand("")))
        Assert.Equal("042", Field(r(1), "BrID"))
        Assert.Equal("042", Field(r(1), "Opbrid"))
        Assert.Equal("15/12/2026", Field(r(1), "BusnDt"))
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnDemand()
        SeedAccounts()
        Run("evOprtnTag=NC", Demand("1", Grid("150")))
        ' The maker's own approval is refused with V040, and the header stays unapproved.
        Assert.Equal("V040", Codes(Run("evOprtnTag=A", Demand("1"))(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM LON_tDemandHdr"))
    End Sub

    <Fact>
    Public Sub CreateWhenShownNumberWasTakenIsQueuedUnderTheNextNumberAndSaysSo()
        SeedAccounts()
        Approved()
        ' Number 1 is already taken by the approved demand, so U2's create that still shows 1 gets
        ' P010 before P006 and is queued as number 2. The queue key joins branch, product, account
        ' and that number with bars.
        Dim r = Run("evOprtnTag=NC;evUsrId=U2", Demand("1", Grid("90")))
        Assert.Equal("P010,P006", Codes(r(1)))
        Assert.Equal("2", Field(r(1), "DemandHdrID"))
        Assert.Equal("001|P1|A1|2", Sql("SELECT ScrMVal FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub DeleteOfDemandWithPendingChangeIsRefusedWithV099()
        SeedAccounts()
        Approved()
        Run("evOprtnTag=MC", Demand("1", Grid("175")))
        ' A change is still queued for demand 1, so the delete is refused with V099 and the header
        ' stays.
        Assert.Equal("V099", Codes(Run("evOprtnTag=D", Demand("1"))(1)))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tDemandHdr"))
    End Sub

    <Fact>
    Public Sub HistoryOfUnknownCopyGivesP019()
        SeedAccounts()
        Approved()
        ' No history copy has key 99, so the answer is status 1 with P019.
        Dim h = Run("evOprtnTag=H", Demand("1", pk:="99"))
        Assert.Equal("1", h(0))
        Assert.Equal("P019", Codes(h(1)))
    End Sub

    <Fact>
    Public Sub RefusedCreateFromDraftKeepsTheDraft()
        SeedAccounts()
        Run("evOprtnTag=NF", Demand("1", Grid("150"), acct:=""))
        ' The draft has no account, so creating from it on M02 fails (status 0), and the draft is
        ' kept.
        Dim r = Run("evOprtnTag=GC;evMnuId=M02", Demand("1", Grid("150"), acct:="", pk:="1"))
        Assert.Equal("0", r(0))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub ChargeEventFillsOptionTypeAndCalculatedAmount()
        SeedAccounts()
        ' Charge C1 fills OptnType F and the amount 100, and a task row disables TTNDemAmt.
        Dim r As String() = Screen().FnCallFrmUIEvent(Req("", Demand("1")), "TXTChargeID", "onchange")
        Assert.Equal("-1", r(0))
        Assert.Equal("F", Field(r(1), "OptnType"))
        Assert.Equal("100", Field(r(1), "DemAmt"))
        Assert.Contains("<CTLID>TTNDemAmt</CTLID><ENABLE>n</ENABLE>", r(1))
        ' CType is needed because a call on the Object returned by Screen() is late-bound and
        ' gives back Object.
        Assert.Equal("-1", CType(Screen().FnCallFrmUIEvent(Req("", Demand("1")), "btnHidden", "ServerClick"), String())(0))
    End Sub

    <Fact>
    Public Sub InactiveChargeIsRefusedWithV025()
        SeedAccounts()
        ' Charge C2 is refused with status 1 and code V025.
        Dim r As String() = Screen().FnCallFrmUIEvent(Req("", Demand("1", charge:="C2")), "TXTChargeID", "onchange")
        Assert.Equal("1", r(0))
        Assert.Equal("V025", Codes(r(1)))
    End Sub
End Class
