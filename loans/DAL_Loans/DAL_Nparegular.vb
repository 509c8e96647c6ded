Namespace DAL_Loans
    ''' <summary>The NPA regularisation screen keeps the status of a loan account through its mandate, as DAL_NachAccStatus does.</summary>
    Public Class DAL_Nparegular
        Inherits DAL_NachAccStatus
    End Class
End Namespace
