Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DALAppropriation
    ''' <summary>How much of a loan account is due: the unpaid demands (LON_tDemand) by their kind of operation.</summary>
    Public Class clsDALAppropriation
        ''' <summary>
        ''' The account's demands due by the date, as rows of ApprRec (OptnTypeID, OverDueAmt: due
        ''' before the date and unpaid, PendAmt: due on it and unpaid).
        ''' </summary>
        Public Function FnGetODAmt(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strFlag As String,
                                   ByVal strOptnTypeID As String, ByVal strFromDt As String, ByVal strToDt As String, ByVal strPurpose As String, ByVal strOther As String) As String
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "ApprRec", "SELECT COALESCE(OptnTypeID, '1') AS OptnTypeID, " &
                "printf('%g', SUM(CASE WHEN DemandDt < @d THEN DemandAmt - COALESCE(PaidAmt, 0) ELSE 0 END)) AS OverDueAmt, " &
                "printf('%g', SUM(CASE WHEN DemandDt = @d THEN DemandAmt - COALESCE(PaidAmt, 0) ELSE 0 END)) AS PendAmt " &
                "FROM LON_tDemand WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND DemandDt <= @d GROUP BY COALESCE(OptnTypeID, '1')",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@d", WELNONO.DAL_Loans.FnIsoDt(strToDt))
            ds.DataSetName = "NewDataSet"
            Return New StrManip().FnDSToXML(ds)
        End Function
    End Class
End Namespace
