Namespace BL_Loans
    ''' <summary>The rules of OM_LoanChqH2H: those of the claim filter.</summary>
    Public Class BL_LoanChqH2H
        Inherits BL_ClaimFilter
    End Class
End Namespace
