Namespace DAL_Loans
    ''' <summary>The security valuation of a loan account (LON_tSecValue), shown in the screen table SAM_tERT.</summary>
    Public Class DAL_LON_SecValue
        Inherits DAL_AcctDetail

        Public Sub New()
            MyBase.New("LON_tSecValue", "SAM_tERT")
        End Sub
    End Class
End Namespace
