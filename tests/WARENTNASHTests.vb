Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>The jobs of OM_WARENTNASH, as ClaimScreenTest and ClaimExportTest run them.</summary>
Public Class WARENTNASHTests
    Inherits ClaimExportTest

    ''' <summary>
    ''' Each call builds a new OM_WARENTNASH from the claim schema and caption files, so Export and
    ''' the delete test never share an instance.
    ''' </summary>
    Protected Overrides Function Screen() As Object
        Return New OM_WARENTNASH With {.ScrXmlSchema = "SAM_tClaim.xml", .ScrXmlCaption = "SAM_tClaim_Caption.xml"}
    End Function

    Protected Overrides Function Export() As String()
        Return Screen().FnExport(Filter(), "Warrant")
    End Function

    <Fact>
    Public Sub DeleteWithNothingExportedSaysWhy()
        SeedClaims()
        ' Claims are seeded, but no export runs before this delete.
        Dim r As String() = Screen().FnDeleteFrmDB(Filter("evOprtnTag=D"))
        ' The result's first element should be "0", and its second, read through Codes, should be
        ' "V023".
        Assert.Equal("0", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub
End Class
