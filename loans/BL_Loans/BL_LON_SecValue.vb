Namespace BL_Loans
    ''' <summary>
    ''' The rules of the security valuation (see BL_AcctDetail); a new entry shows the account's
    ''' figures, its last valuation (unset dates as 1900-01-01) and the customer's other loans.
    ''' </summary>
    Public Class BL_LON_SecValue
        Inherits BL_AcctDetail

        Public Sub New()
            MyBase.New("LON_tSecValue", "SELECT i.AlterAcctId, i.SanctionAmt, i.AccStatus, i.NpaStatus AS Status, i.LnAmt AS Lnamt, " &
                "COALESCE(i.FirstDisbDt, '1900-01-01') AS firstdisbdt, COALESCE(i.LastDisbDt, '1900-01-01') AS Lastdisbdt, s.SecID AS Securityid, s.PropID AS Propertyid, " &
                "s.RezVal AS Securtiyval, s.DMSEC AS Datsecchar, s.DSSEC AS Datesatis, s.Bulk AS DateBulksatis, COALESCE(s.Asondate, '1900-01-01') AS Lastupdate, " &
                "(SELECT group_concat(l.AcctID, ',') FROM LON_tInstEnt l WHERE l.CusID = i.CusID AND l.AcctID <> i.AcctID) AS LinkLoanList " &
                "FROM LON_tInstEnt i LEFT JOIN LON_tSecValue s ON s.BrID = i.BrID AND s.PrdID = i.PrdID AND s.AcctID = i.AcctID WHERE i.BrID = @b AND i.PrdID = @p AND i.AcctID = @a")
        End Sub
    End Class
End Namespace
