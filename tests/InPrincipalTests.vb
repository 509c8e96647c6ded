Imports Xunit

''' <summary>The in-principle screen: the tests of RiskAssessmentTests on its class, where the product stands for the account.</summary>
Public Class InPrincipalTests
    Inherits RiskAssessmentTests

    Protected Overrides Function Screen() As Object
        Return New WELNONO.OM_LOANS.OM_InPrincipal With {.ScrXmlSchema = "BRS_tInstEnt.xml", .ScrXmlCaption = "BRS_tInstEnt_Caption.xml"}
    End Function

    Protected Overrides ReadOnly Property Acct As String = "HL"

    ''' <summary>The screen stores a create without queueing it, so it is approved.</summary>
    Protected Overrides ReadOnly Property CreateFlag As String = "N"

    <Fact>
    Public Sub CreateIsWrittenAtOnceWithP020()
        Dim r = Run("evOprtnTag=NC", Risk())
        Assert.Equal("P020", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RiskRateIsTheProductsBandForTheScore()
        Sql("INSERT INTO LON_tRiskRate VALUES ('HL', 0, 10, 'Low'), ('HL', 10.5, 25, 'High')")
        Dim om As New WELNONO.OM_LOANS.OM_InPrincipal
        Dim r = om.GETRiskRateom("k", "HL", "500000", "C1", "40000", "10000", "800000", "3", "4", "2", "2", "1")
        Assert.Equal("High", Field(r(1), "RiskRate"))
        Assert.Equal("V023", Codes(New WELNONO.DAL_Loans.DAL_InPrincipal().GetRiskRate("k", "PL", "1", "C1", "1", "1", "1", "1", "1", "1", "1", "1")(1)))
    End Sub
End Class
