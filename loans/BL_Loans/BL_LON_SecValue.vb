Namespace BL_Loans
    ''' <summary>The rules of the security valuation: the account must be given and exist.</summary>
    Public Class BL_LON_SecValue
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"0" with a message when the account is missing or unknown; else "1" when a change waits for approval, "-1" when none does.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnAcctValdtn(strUnqID, strXML, ScrXmlCaption)
        End Function

        ''' <summary>
        ''' For a new entry: "-1" with the account's figures and its last valuation (unset dates as
        ''' 1900-01-01) and the customer's other loans; "0" with message V023 when it does not exist.
        ''' </summary>
        Public Function FnRecValdtn1(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnAcctDetails(strUnqID, strXML, "SELECT i.AlterAcctId, i.SanctionAmt, i.AccStatus, i.NpaStatus AS Status, i.LnAmt AS Lnamt, " &
                "COALESCE(i.FirstDisbDt, '1900-01-01') AS firstdisbdt, COALESCE(i.LastDisbDt, '1900-01-01') AS Lastdisbdt, s.SecID AS Securityid, s.PropID AS Propertyid, " &
                "s.RezVal AS Securtiyval, s.DMSEC AS Datsecchar, s.DSSEC AS Datesatis, s.Bulk AS DateBulksatis, COALESCE(s.Asondate, '1900-01-01') AS Lastupdate, " &
                "(SELECT group_concat(l.AcctID, ',') FROM LON_tInstEnt l WHERE l.CusID = i.CusID AND l.AcctID <> i.AcctID) AS LinkLoanList " &
                "FROM LON_tInstEnt i LEFT JOIN LON_tSecValue s ON s.BrID = i.BrID AND s.PrdID = i.PrdID AND s.AcctID = i.AcctID WHERE i.BrID = @b AND i.PrdID = @p AND i.AcctID = @a")
        End Function
    End Class
End Namespace
