Namespace BL_Loans
    ''' <summary>The rules of the security details for TDS (see BL_AcctDetail).</summary>
    Public Class BL_LON_SecTDS
        Inherits BL_AcctDetail

        Public Sub New()
            MyBase.New("LON_tSecTDS")
        End Sub
    End Class
End Namespace
