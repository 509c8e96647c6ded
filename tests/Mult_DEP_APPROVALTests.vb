Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>The jobs of OM_Mult_DEP_APPROVAL: those of ClaimScreenTest, and the steps of the approval.</summary>
Public Class Mult_DEP_APPROVALTests
    Inherits ClaimScreenTest

    Protected Overrides Function Screen() As Object
        Return New OM_Mult_DEP_APPROVAL With {.ScrXmlSchema = "SAM_tClaim.xml", .ScrXmlCaption = "SAM_tClaim_Caption.xml"}
    End Function

    Private Function SetStep(ByVal op As String, Optional ByVal user As String = "U1") As String()
        ' Every step goes through FnSetToDB with a claim filter carrying the operation and user.
        ' U1 is the maker unless another user is named.
        Return Screen().FnSetToDB(Filter("evOprtnTag=" & op & ";evUsrId=" & user))
    End Function

    <Fact>
    Public Sub SentClaimsAreListedInModifyAndApprovedByAnotherUser()
        SeedClaims()
        ' C sends both seeded claims for approval. The M fetch then lists the two ClaimID elements
        ' in element 2 of the reply, and the plain filter returns an empty dataset.
        Dim c = SetStep("C")
        Assert.Equal("-1", c(0))
        Assert.Contains("2 claim(s) sent for approval", Field(c(1), "TEXT"))
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(CType(Screen().FnFetchFrmDB(Filter("evOprtnTag=M")), String())(2), "<ClaimID>").Count)
        Assert.Equal("<NewDataSet />", CType(Screen().FnFetchFrmDB(Filter()), String())(2))
        ' U2 approves both claims, which are recorded with status A and ChkBy U2.
        Assert.Contains("2 claim(s) approved", Field(SetStep("A", "U2")(1), "TEXT"))
        Assert.Equal("2", Sql("SELECT COUNT(*) FROM LON_tClaimApprv WHERE Status = 'A' AND ChkBy = 'U2'"))
    End Sub

    <Fact>
    Public Sub CheckerSeesTheBranchsSentClaimsInModify()
        SeedClaims()
        SetStep("C")
        ' Sent as U2, the modify fetch still lists both claims sent by U1 of the same branch.
        Dim m = CType(Screen().FnFetchFrmDB(Filter("evOprtnTag=M;evUsrId=U2")), String())
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(m(2), "<ClaimID>").Count)
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnClaims()
        SeedClaims()
        SetStep("C")
        ' U1 sent the claims, so U1's approval answers 0 with V002 and approves none.
        Dim a = SetStep("A")
        Assert.Equal("0", a(0))
        Assert.Equal("V002", Codes(a(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tClaimApprv WHERE Status = 'A'"))
    End Sub

    <Fact>
    Public Sub RejectedClaimsMayBeSentAgain()
        SeedClaims()
        SetStep("C")
        ' After U2 rejects with R_1, the same claims can be sent again, and C answers -1.
        Assert.Contains("2 claim(s) rejected", Field(SetStep("R_1", "U2")(1), "TEXT"))
        Assert.Equal("2", Sql("SELECT COUNT(*) FROM LON_tClaimApprv WHERE Status = 'R_1'"))
        Assert.Equal("-1", SetStep("C")(0))
    End Sub
End Class
