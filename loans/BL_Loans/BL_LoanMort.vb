Namespace BL_Loans
    ''' <summary>The rules of the mortgage details (see BL_AcctDetail).</summary>
    Public Class BL_LoanMort
        Inherits BL_AcctDetail

        Public Sub New()
            MyBase.New("LON_tLoanMort")
        End Sub
    End Class
End Namespace
