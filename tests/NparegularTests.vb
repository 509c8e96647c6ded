Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>OM_Nparegular is the mandate status screen under another menu: the jobs of MandateStatusTests.</summary>
Public Class NparegularTests
    Inherits MandateStatusTests

    Protected Overrides Function Screen() As Object
        ' Uses the same schema and caption files as OM_NachAccStatus.
        Return New OM_Nparegular With {.ScrXmlSchema = "NachAccStatus.xml", .ScrXmlCaption = "NachAccStatus_Caption.xml"}
    End Function

    ''' <summary>
    ''' The base class's Mandate is Private, so this class keeps its own copy. It always asks for
    ''' Freezed Y and sends no pending key.
    ''' </summary>
    Private Shared Function Mandate(ByVal acctID As String) As String()()
        Return {New String() {"Lon_tNachmandate", "BrID=001", "PrdID=P1", "AcctID=" & acctID, "Uniqueid=U100", "FreezedDt=15/12/2026"},
                New String() {"LON_tInstEnt", "BrID=001", "PrdID=P1", "AcctID=" & acctID, "Freezed=Y"},
                New String() {"TBLCONTROL", "OpBrid=001", "MnuId=", "PrevStatus=N", "PrevDate=01/12/2026"}, New String() {"TBLCONTROLDEF", "HDU_PK_ID="}}
    End Function

    <Fact>
    Public Sub ModifyFetchShowsTheChangeWaitingForApproval()
        Screen().FnSetToDB(Req("evJobRole=CLERK;evOprtnTag=MC", Mandate("A1")), "N")
        Dim r As String() = Screen().FnFetchFrmDB(Req("evJobRole=CLERK;evOprtnTag=M", Mandate("A1")), False)
        Assert.Equal("-1", r(0))
        Assert.Equal("Y", Field(r(1), "Freezed"))
    End Sub

    <Fact>
    Public Sub ChangeOnApprovalMenuOfAccountWithoutMandateIsNotReportedAsSaved()
        ' Account A9 has no mandate, so the change answers 0 with V023 on this screen too.
        Dim r As String() = Screen().FnSetToDB(Req("evJobRole=CLERK;evOprtnTag=MC", Mandate("A9")), "N")
        Assert.Equal("0", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub
End Class
