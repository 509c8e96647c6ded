Namespace DAL_Loans
    ''' <summary>The claims of the claim warrant screen (OM_WARENTNASH): listed for a period, checked, exported to a file.</summary>
    Public Class DAL_WARENTNASH
        Inherits DAL_ClaimPrint

        ''' <summary>The claims still to export, at most strTot of them: {"-1", "", rows}. The screen passes no user (strUId) and its transaction type again (strResultvalu).</summary>
        Public Function FnFetchChqprint(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFromDate As String, ByVal strToDate As String, ByVal strTxnType As String,
                                        ByVal strTot As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strUId As String, ByVal strResultvalu As String) As String()
            Return FnPendingClaims(strUnqID, strBrID, strFromDate, strToDate, strTxnType, strPrdID, strAcctID, strTot)
        End Function

        ''' <summary>Writes the claims still to export to a CSV file named after strType and marks them exported.</summary>
        Public Function FnExport(ByVal strUnqID As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal strType As String) As String()
            Return FnExportClaims(strUnqID, strXML, strUsrID, strDtTime, strType)
        End Function
    End Class
End Namespace
