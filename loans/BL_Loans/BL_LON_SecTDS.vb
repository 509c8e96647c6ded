Namespace BL_Loans
    ''' <summary>The rules of the security details for TDS (see BL_AcctDetail); a new entry shows the account's key.</summary>
    Public Class BL_LON_SecTDS
        Inherits BL_AcctDetail

        Public Sub New()
            MyBase.New("SELECT BrID, PrdID, AcctID FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a")
        End Sub
    End Class
End Namespace
