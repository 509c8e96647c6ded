Namespace BL_Loans
    ''' <summary>The rules of an in-principle assessment: those of BL_RiskAssessment, the product standing for the account.</summary>
    Public Class BL_InPrincipal
        Inherits BL_RiskAssessment

        Protected Overrides Function FnAcctID(ByVal row As DataRow) As String
            Return FnVal(row, "PrdID")
        End Function
    End Class
End Namespace
