Namespace BL_Loans
    ''' <summary>The rules of OM_PREMETCALC: those of the claim filter.</summary>
    Public Class BL_PREMETCALC
        Inherits BL_ClaimFilter
    End Class
End Namespace
