Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_Loans
    ''' <summary>The amount of a product's charge.</summary>
    Public Class clsDmdChrgCalc
        ''' <summary>
        ''' The charge's amount (table Charge, column ChrgAmt): its fixed amount plus its percentage
        ''' of dblBaseAmt; no row when the product has no such charge. The screen passes 0 for the
        ''' base amount and the other figures, which the calculation does not use.
        ''' </summary>
        Public Function FnChrgRoutine(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strChargeID As String, ByVal dblBaseAmt As Double,
                                      ByVal intArg1 As Integer, ByVal intArg2 As Integer, ByVal intArg3 As Integer, ByVal intArg4 As Integer) As DataSet
            Return DataAccess.FnGetDataSet(strUnqID, "Charge", "SELECT CAST(COALESCE(NULLIF(FixedAmt, ''), 0) AS REAL) + @amt * CAST(COALESCE(NULLIF(ChrgPct, ''), 0) AS REAL) / 100 AS ChrgAmt " &
                "FROM LON_tPrdChrg WHERE PrdID = @p AND ChargeID = @c", "@amt", dblBaseAmt, "@p", strPrdID, "@c", strChargeID)
        End Function
    End Class
End Namespace
