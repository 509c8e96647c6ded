Namespace BL_Loans
    ''' <summary>The rules of OM_WARENTNASH: those of the claim filter.</summary>
    Public Class BL_WARENTNASH
        Inherits BL_ClaimFilter
    End Class
End Namespace
