Imports WELNONO.OM_LOANS

''' <summary>The SARFAESI screen records the same entry as the suit screen: its jobs are the suit screen's tests, run through OM_LoanSarfaesi.</summary>
Public Class LoanSarfaesiTests
    Inherits LoanSuitTests

    Protected Overrides Function Screen() As Object
        Return New OM_LoanSarfaesi With {.ScrXmlSchema = "LON_tSuit.xml", .ScrXmlCaption = "LON_tInstEnt_Caption.xml"}
    End Function
End Class
