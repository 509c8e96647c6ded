Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>
    ''' The in-principle assessments: the records of DAL_RiskAssessment, made before the account
    ''' exists, so the screen keys them by branch and product and its product stands for the account.
    ''' </summary>
    Public Class DAL_InPrincipal
        Inherits DAL_RiskAssessment

        ''' <summary>The in-principle screen stores a create without queueing it.</summary>
        Protected Overrides ReadOnly Property CreateQueued As Boolean = False

        Protected Overrides Function FnAcctID(ByVal row As DataRow) As String
            Return FnVal(row, "PrdID")
        End Function

        ''' <summary>
        ''' The risk rate of the product for the score of the grades given (financial discipline,
        ''' banking transactions, primary security, performance, mode), from LON_tRiskRate: "-1" with
        ''' the score and the rate, "0" with message V023 when no band of the product holds the score.
        ''' </summary>
        Public Function GetRiskRate(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strAmtReq As String, ByVal strCusID As String, ByVal strTotMonInc As String, ByVal strTotMonDed As String,
                                    ByVal strProjCost As String, ByVal strFinDis As String, ByVal strBanTxn As String, ByVal strPrim As String, ByVal strPerf As String, ByVal strMod As String) As String()
            Dim score As Double = 0
            For Each g As String In {strFinDis, strBanTxn, strPrim, strPerf, strMod}
                score += Val(g)
            Next
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT @s AS Score, RiskRate FROM LON_tRiskRate WHERE PrdID = @p AND @s BETWEEN MinScore AND MaxScore",
                "@p", strPrdID, "@s", score)
            Return FnRowsReply(ds, "")
        End Function
    End Class
End Namespace
