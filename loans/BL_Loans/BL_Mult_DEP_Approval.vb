Namespace BL_Loans
    ''' <summary>The rules of OM_Mult_DEP_APPROVAL: those of the claim filter.</summary>
    Public Class BL_Mult_DEP_Approval
        Inherits BL_ClaimFilter
    End Class
End Namespace
