Imports TTDataAccess.FRW.TTDataAccess

''' <summary>The interest routine of deposits, as screens run it to show what a deposit has earned.</summary>
Public Class clsIRC_IntRoutine
    ''' <summary>
    ''' The simple interest a deposit (DEP_tDepAcctMst) has accrued from its deposit date to
    ''' strToDt at its rate, on a 365-day year, as column INTEREST; no column when the deposit is
    ''' not on file.
    ''' </summary>
    Public Function FnIntRoutineOnSCR(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                      ByVal strFromDt As String, ByVal strToDt As String, ByVal strBusnDt As String, ByVal strUsrID As String) As DataSet
        Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT DepAmt, ROI, DepDt FROM DEP_tDepAcctMst WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
            "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
        Dim res As New DataSet("NewDataSet")
        Dim dt As DataTable = res.Tables.Add("Table")
        If ds.Tables(0).Rows.Count = 0 Then Return res
        Dim row As DataRow = ds.Tables(0).Rows(0)
        Dim fromDt As String = FnDateIso(row("DepDt")), toDt As String = FnDateIso(strToDt)
        Dim days As Double = If(fromDt = "" OrElse toDt = "", 0, Math.Max(0, (Date.Parse(toDt) - Date.Parse(fromDt)).TotalDays))
        dt.Columns.Add("INTEREST", GetType(String))
        dt.Rows.Add(Math.Round(WELNONO.DAL_Loans.FnNum(row("DepAmt")) * WELNONO.DAL_Loans.FnNum(row("ROI")) / 100 * days / 365, 2).ToString(Globalization.CultureInfo.InvariantCulture))
        Return res
    End Function
End Class
