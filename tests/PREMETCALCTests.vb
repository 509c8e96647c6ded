Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>The jobs of OM_PREMETCALC, as ClaimScreenTest and ClaimExportTest run them.</summary>
Public Class PREMETCALCTests
    Inherits ClaimExportTest

    Protected Overrides Function Screen() As Object
        Return New OM_PREMETCALC With {.ScrXmlSchema = "SAM_tClaim.xml", .ScrXmlCaption = "SAM_tClaim_Caption.xml"}
    End Function

    Protected Overrides Function Export() As String()
        Return Screen().FnExport(Filter())
    End Function
End Class
