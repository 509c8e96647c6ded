Namespace BL_Loans
    ''' <summary>The rules of the SARFAESI screen: those of the suit screen (BL_LoanSuite), on the same entry.</summary>
    Public Class BL_LoanSarfaesi
        Inherits BL_LoanSuite
    End Class
End Namespace
