Imports TTDataAccess.FRW.TTDataAccess

''' <summary>Which screens keep a history copy of each write of their records (LON_tScrHist).</summary>
Public Module ScrHistory
    ''' <summary>"Y" when the screen keeps a history of its records, else "N".</summary>
    Public Function FnIsHistory(ByVal strUnqID As String, ByVal strScrID As String, ByVal strMnuID As String) As String
        Return If(DataAccess.FnScalar(strUnqID, "SELECT KeepHist FROM LON_tScrHist WHERE ScrID = @s", "@s", strScrID), "N")
    End Function
End Module
