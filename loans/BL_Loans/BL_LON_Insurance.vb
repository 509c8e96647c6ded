Namespace BL_Loans
    ''' <summary>The rules of the insurance policy (see BL_AcctDetail); a new entry shows the account's customer, holder, status, sanction, tenure, rate and EMI.</summary>
    Public Class BL_LON_Insurance
        Inherits BL_AcctDetail

        Public Sub New()
            MyBase.New("LON_tInsurance", "SELECT CusID AS Cusid, MemLName, AccStatus AS acctstatus, SanctionDt AS sanctiondate, DisbStatus AS Disburstatus, " &
                "Tenure AS Loantenure, ExpiryDt AS Loanexpiry, ROI AS loanroi, EMI AS loanemi FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a")
        End Sub
    End Class
End Namespace
