''' <summary>Whether a screen keeps a history copy of each write of its records, for the screens that ask it unqualified (FnIsHistory).</summary>
Public Module ScrHistory
    ''' <summary>"Y" when the screen (or its menu) keeps history, by the rules of LON_tHistReq as DAL_ChgSanAmt.FnIsHistoryReq reads them; else "N".</summary>
    Public Function FnIsHistory(ByVal strUnqID As String, ByVal strScrID As String, ByVal strMnuID As String) As String
        Return New DAL_Loans.DAL_ChgSanAmt().FnIsHistoryReq(strUnqID, strScrID, strMnuID)
    End Function
End Module
