Namespace BL_Loans
    ''' <summary>The rules of the NPA regularisation screen, those of BL_NachAccStatus.</summary>
    Public Class BL_Nparegular
        Inherits BL_NachAccStatus
    End Class
End Namespace
