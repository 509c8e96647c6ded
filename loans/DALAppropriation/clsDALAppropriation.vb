Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DALAppropriation
    ''' <summary>How much of a loan account is due: its unpaid demands (LON_tDemand).</summary>
    Public Class clsDALAppropriation
        ''' <summary>
        ''' The account's demands due by strToDt, as one row of ApprRec for the kind of operation
        ''' asked (OptnTypeID; OverDueAmt: due before the date and unpaid, PendAmt: due on it and unpaid).
        ''' </summary>
        Public Function FnGetODAmt(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strFlag As String,
                                   ByVal strOptnTypeID As String, ByVal strFromDt As String, ByVal strToDt As String, ByVal strPurpose As String, ByVal strOther As String) As String
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "ApprRec", "SELECT @t AS OptnTypeID, " &
                "printf('%g', COALESCE(SUM(CASE WHEN DemandDt < @d THEN DemandAmt - COALESCE(PaidAmt, 0) END), 0)) AS OverDueAmt, " &
                "printf('%g', COALESCE(SUM(CASE WHEN DemandDt = @d THEN DemandAmt - COALESCE(PaidAmt, 0) END), 0)) AS PendAmt " &
                "FROM LON_tDemand WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND DemandDt <= @d",
                "@t", strOptnTypeID, "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@d", FnDateIso(strToDt))
            Return New StrManip().FnDSToXML(ds)
        End Function
    End Class
End Namespace
