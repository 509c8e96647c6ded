Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>The jobs of OM_ManualLoanDemand: those of DemandScreenTest and its own.</summary>
Public Class ManualLoanDemandTests
    Inherits DemandScreenTest

    Protected Overrides Function Screen() As Object
        Return New OM_ManualLoanDemand With {.ScrXmlSchema = "ManualLoanDemand.xml", .ScrXmlCaption = "Demand_Caption.xml"}
    End Function

    ''' <summary>
    ''' The grid column and the extra environment (log date 15 December 2026) that
    ''' DemandScreenTest's jobs take for this screen.
    ''' </summary>
    Protected Overrides ReadOnly Property GridCol As String = "Grd_Details_GrdXml"

    Protected Overrides ReadOnly Property ExtraEnv As String = ";evLogDt=2026-12-15"

    Protected Overrides Function Demand(ByVal hdr As String, Optional ByVal grd As String = "", Optional ByVal acct As String = "A1", Optional ByVal charge As String = "C1",
                                        Optional ByVal optn As String = "", Optional ByVal pk As String = "") As String()()
        ' BusnDt is 15/12/2026, and the name fields DBrID, DPrdID and DAcctID are sent blank, so
        ' any names in a reply come from the screen. The detail carries one charge line, and the
        ' account row has AcctLevelAdd=Y.
        Return {New String() {"LON_tDemandHdr", "DemandHdrID=" & hdr, "BrID=001", "PrdID=P1", "AcctID=" & acct, "BusnDt=15/12/2026", "DBrID=", "DPrdID=", "DAcctID="},
                New String() {"LON_tDemandDet", "ChargeID=" & charge, "OptnType=" & optn, "OptnTypeID=", "DOptnType=", "DemAmt=0"},
                New String() {"LON_tInstEnt", "AcctLevelAdd=Y"},
                New String() {"TBLCONTROL", "OprBrID=001", "TransactionDate=", "AddressRdOnly=", "Grd_Details_GrdXml=" & grd},
                New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Private Function UIEvent(ByVal control As String, ByVal tables()() As String) As String()
        ' Sends an onchange of the named control with no environment values.
        Return Screen().FnCallFrmUIEvent(Req("", tables), control, "onchange")
    End Function

    <Fact>
    Public Sub InitPageTakesBranchAndBusinessDateFromEnvironment()
        ' TransactionDate is blank in the request, so the 15/12/2026 in the reply is filled by
        ' FnInitPage. BrID follows evBrId.
        Dim r As String() = Screen().FnInitPage(Req("evBrId=042", Demand("")))
        Assert.Equal("042", Field(r(1), "BrID"))
        Assert.Equal("15/12/2026", Field(r(1), "TransactionDate"))
    End Sub

    <Fact>
    Public Sub NewAndViewShowBranchProductAndAccountNames()
        SeedAccounts()
        ' The new fetch fills DAcctID with the account holder's name. After approval, the view
        ' fills DPrdID with the product name.
        Assert.Equal("Asha Rao", Field(Run("evOprtnTag=N", Demand(""))(1), "DAcctID"))
        Approved()
        Assert.Equal("Personal loan", Field(Run("evOprtnTag=V", Demand("1"))(1), "DPrdID"))
    End Sub

    <Fact>
    Public Sub NewFromRequestWithoutNameFieldsShowsNames()
        SeedAccounts()
        Dim hdr As String() = {"LON_tDemandHdr", "DemandHdrID=", "BrID=001", "PrdID=P1", "AcctID=A1", "BusnDt=15/12/2026"}
        ' Swaps only the first table for a header lacking the three name fields and keeps the
        ' other tables of Demand. The names must still be returned.
        Dim r = Run("evOprtnTag=N", {hdr}.Concat(Demand("").Skip(1)).ToArray())
        Assert.Equal("-1", r(0))
        Assert.Equal("Asha Rao", Field(r(1), "DAcctID"))
    End Sub

    <Fact>
    Public Sub DeleteOfUnknownDemandIsNotReportedDone()
        SeedAccounts()
        Approved()
        ' Demand 9 was never saved, so the delete answers 0 and the one approved header remains.
        Dim r = Run("evOprtnTag=D", Demand("9"))
        Assert.Equal("0", r(0))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tDemandHdr"))
    End Sub

    <Fact>
    Public Sub CreateWhenShownNumberWasTakenSavesUnderNextNumberAndSaysSo()
        SeedAccounts()
        Approved()
        ' Demand 1 already exists with 150. A create still shown as number 1, with an amount of
        ' 90, is saved as demand 2. It answers P010 alongside P020, and demand 1 keeps its 150.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02;evUsrId=U2", Demand("1", Grid("90")))
        Assert.Equal("P010,P020", Codes(r(1)))
        Assert.Equal("2", Field(r(1), "DemandHdrID"))
        Assert.Equal("150", Amount("1"))
        Assert.Equal("90", Amount("2"))
    End Sub

    <Fact>
    Public Sub NewNumberFollowsTheChargeDemandsOfTheAccount()
        SeedAccounts()
        Dim charges As New OM_DemandCharges With {.ScrXmlSchema = "DemandCharges.xml", .ScrXmlCaption = "Demand_Caption.xml"}
        ' Saves charge demand 1 for account A1 through OM_DemandCharges. The manual screen's next
        ' offered number is then 2, so both screens draw numbers from the same account series.
        Assert.Equal("-1", charges.FnSetToDB(Req("evOprtnTag=NC;evMnuId=M02", {"LON_tDemandHdr", "DemandHdrID=1", "BrID=001", "PrdID=P1", "AcctID=A1", "BusnDt=15/12/2026"},
                                                  {"TBLCONTROL", "DemandCharges_GrdXml=" & Grid("200")}, {"TBLCONTROLDEF", "HDU_PK_ID="}), "N")(0))
        Assert.Equal("2", Field(Run("evOprtnTag=N", Demand(""))(1), "DemandHdrID"))
    End Sub

    <Fact>
    Public Sub ChargeAndOptionEventsFillTheirFields()
        SeedAccounts()
        ' Charge C1 fills option type F, option F fills its description Fixed, and AcctLevelAdd Y
        ' leaves AddressRdOnly at N.
        Assert.Equal("F", Field(UIEvent("TXTChargeID", Demand("1"))(1), "OptnType"))
        Assert.Equal("Fixed", Field(UIEvent("TXTOptnType", Demand("1", optn:="F"))(1), "DOptnType"))
        Assert.Equal("N", Field(UIEvent("CHKAcctLevelAdd", Demand("1"))(1), "AddressRdOnly"))
        Assert.Equal("-1", UIEvent("btnHidden", Demand("1"))(0))
    End Sub

    <Fact>
    Public Sub UnknownOptionTypeIsClearedWithV025()
        SeedAccounts()
        ' Option type X is unknown, so the event answers V025 and blanks OptnType.
        Dim r = UIEvent("TXTOptnType", Demand("1", optn:="X"))
        Assert.Equal("V025", Codes(r(1)))
        Assert.Equal("", Field(r(1), "OptnType"))
    End Sub
End Class
