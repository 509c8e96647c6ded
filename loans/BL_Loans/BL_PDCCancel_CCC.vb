Namespace BL_Loans
    ''' <summary>The rules of the CCC post-dated cheque cancel screen, those of the cancel screen.</summary>
    Public Class BL_PDCCancel_CCC
        Inherits BL_PDCCancel
    End Class
End Namespace
