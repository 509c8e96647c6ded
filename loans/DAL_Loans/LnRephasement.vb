Namespace DAL_Loans
    ''' <summary>The rephasement of a loan's schedule; the account screens only hold an instance of it.</summary>
    Public Class LnRephasement
    End Class
End Namespace
