Namespace BL_Loans
    ''' <summary>The rules of the CCC post-dated cheque batch screen, those of the batch screen.</summary>
    Public Class BL_PDCScreen_CCC
        Inherits BL_PDCScreen
    End Class
End Namespace
