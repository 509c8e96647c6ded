Namespace BL_Loans
    ''' <summary>The rules of OM_ManualLoanDemand: those of the demand header.</summary>
    Public Class BL_ManualLoanDemand
        Inherits BL_DemandHdr
    End Class
End Namespace
