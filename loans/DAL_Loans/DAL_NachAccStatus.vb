Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>
    ''' The status of a loan account reached through its NACH mandate (Lon_tNachmandate: the mandate
    ''' Uniqueid of an account). The screens pass the account number or the mandate's Uniqueid as the
    ''' key, and the product only where they know it; the status is written as DAL_ChgAccStatus does.
    ''' </summary>
    Public Class DAL_NachAccStatus
        Inherits DAL_ChgAccStatus

        Private Const Mandate As String = " FROM Lon_tNachmandate m JOIN LON_tInstEnt i ON i.BrID = m.BrID AND i.PrdID = m.PrdID AND i.AcctID = m.AcctID " &
            "WHERE m.BrID = @b AND (@p = '' OR m.PrdID = @p) AND @k IN (m.AcctID, m.Uniqueid)"

        ''' <summary>"1" with the mandate (BrID, PrdID, AcctID, Uniqueid) and its account's Freezed and FreezedDt, strKey its account number or Uniqueid; "0" with V023 when there is none.</summary>
        Public Overrides Function FnGetData(ByVal strUnqID As String, ByVal strBrID As String, ByVal strKey As String, ByVal strPrdID As String) As String()
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "Lon_tNachmandate", "SELECT m.BrID, m.PrdID, m.AcctID, m.Uniqueid, i.Freezed, i.FreezedDt" & Mandate,
                "@b", strBrID, "@p", If(strPrdID, ""), "@k", strKey))
        End Function

        ''' <summary>"1" with SendToEdit, LstModBy and LstModDt of the mandate's account; "0" when there is none.</summary>
        Public Overrides Function FnFetchRecStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strKey As String) As String()
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT i.SendToEdit, i.LstModBy, i.LstModDt" & Mandate,
                "@b", strBrID, "@p", If(strPrdID, ""), "@k", strKey))
        End Function

        ''' <summary>"-1" with the mandate's BrID and AcctID and the branch's name (BrName).</summary>
        Public Overrides Function FnGetDesc(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strKey As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "Lon_tNachmandate", "SELECT m.BrID, m.AcctID, b.BrName" & Mandate.Replace(" WHERE", " LEFT JOIN SAM_tBrMst b ON b.BrID = m.BrID WHERE"),
                "@b", strBrID, "@p", If(strPrdID, ""), "@k", strKey), "")
        End Function

        ''' <summary>"1" with a copy of an account's status from the history by its key, as the screen's Lon_tNachmandate.</summary>
        Public Overrides Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "Lon_tNachmandate", "SELECT h.BrID, h.PrdID, h.AcctID, m.Uniqueid, h.Freezed, h.FreezedDt FROM LON_tInstEnt_H h " &
                "LEFT JOIN Lon_tNachmandate m ON m.BrID = h.BrID AND m.PrdID = h.PrdID AND m.AcctID = h.AcctID WHERE h.HistID = @h", "@h", strHistID))
        End Function
    End Class
End Namespace
