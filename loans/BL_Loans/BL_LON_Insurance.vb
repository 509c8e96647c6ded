Namespace BL_Loans
    ''' <summary>The rules of the insurance policy: the account must be given and exist.</summary>
    Public Class BL_LON_Insurance
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"0" with a message when the account is missing or unknown; else "1" when a change waits for approval, "-1" when none does.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnAcctValdtn(strUnqID, strXML, ScrXmlCaption)
        End Function

        ''' <summary>For a new entry: "-1" with the account's customer, holder, status, sanction, tenure, rate and EMI; "0" with message V023 when it does not exist.</summary>
        Public Function FnRecValdtn1(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnAcctDetails(strUnqID, strXML, "SELECT CusID AS Cusid, AcctName AS MemLName, AccStatus AS acctstatus, SanctionDt AS sanctiondate, DisbStatus AS Disburstatus, " &
                "Tenure AS Loantenure, ExpiryDt AS Loanexpiry, ROI AS loanroi, EMI AS loanemi FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a")
        End Function
    End Class
End Namespace
