Namespace DAL_Loans
    ''' <summary>The cancellation of post-dated cheques for the CCC screen, which keeps them as the cancel screen does.</summary>
    Public Class DAL_PDCCancel_CCC
        Inherits DAL_PDCCancel
    End Class
End Namespace
