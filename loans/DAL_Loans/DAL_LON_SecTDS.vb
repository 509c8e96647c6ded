Namespace DAL_Loans
    ''' <summary>The security details kept for TDS of a loan account (LON_tSecTDS), shown in the screen table SAM_tERT.</summary>
    Public Class DAL_LON_SecTDS
        Inherits DAL_AcctDetail

        Public Sub New()
            MyBase.New("LON_tSecTDS", "SAM_tERT")
        End Sub
    End Class
End Namespace
