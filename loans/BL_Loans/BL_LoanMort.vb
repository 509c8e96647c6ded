Namespace BL_Loans
    ''' <summary>The rules of the mortgage details (see BL_AcctDetail).</summary>
    Public Class BL_LoanMort
        Inherits BL_AcctDetail
    End Class
End Namespace
