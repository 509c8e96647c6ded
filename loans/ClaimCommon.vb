Imports System.Text
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

''' <summary>
''' What the claim screens share: the claims (LON_tClaim) of a branch, a period, a transaction
''' type, a product and an account; the export of claims to a file, recorded in LON_tClaimExport
''' so that a claim is paid out once.
''' </summary>
Friend Module ClaimCommon
    Private Const ClaimCols As String = "c.ClaimID, c.BrID, c.PrdID, c.AcctID, c.TxnType, c.TxnDt, c.Payee, c.Amount"

    ''' <summary>
    ''' The rules of a claim filter (table SAM_tClaim of the screen XML): branch and both dates
    ''' are required, and the period may not end before it starts. "-1", else "0" with the message.
    ''' </summary>
    Friend Function FnClaimFilterValdtn(ByVal strXML As String, ByVal strCaption As String) As String()
        Dim objMsg As New clsXMLMessage
        Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
        objMsg.FuncGetXMLString(strXML, dsEnv, ds, strErr)
        Dim strLang As String = FnVal(dsEnv.Tables(0).Rows(0), "evUsrBrwLang")
        Dim row As DataRow = If(ds.Tables("SAM_tClaim") Is Nothing OrElse ds.Tables("SAM_tClaim").Rows.Count = 0, Nothing, ds.Tables("SAM_tClaim").Rows(0))
        For Each col As String In {"Brid", "Fromdate", "Todate"}
            If FnVal(row, col) = "" Then Return FnMsgReply("0", "V017", strLang, clsXMLMessage.FnReadCaption(strCaption, "SAM_tClaim", col))
        Next
        Dim strFrom As String = FnDateIso(FnVal(row, "Fromdate")), strTo As String = FnDateIso(FnVal(row, "Todate"))
        If strFrom = "" OrElse strTo = "" OrElse String.CompareOrdinal(strFrom, strTo) > 0 Then
            Return FnMsgReply("0", "V801", strLang, clsXMLMessage.FnReadCaption(strCaption, "SAM_tClaim", "Fromdate") & "|" & clsXMLMessage.FnReadCaption(strCaption, "SAM_tClaim", "Todate"))
        End If
        Return New String() {"-1", ""}
    End Function

    ''' <summary>
    ''' The claims of a branch and period (dates as the screen gives them), of the transaction type,
    ''' product and account where these are given, at most strTot of them when that is a number
    ''' above 0. strWhich "P" keeps the claims not exported yet, "E" those exported already, "" all
    ''' of them. Each row tells whether it was exported.
    ''' </summary>
    Friend Function FnClaims(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFrom As String, ByVal strTo As String, ByVal strTxnType As String,
                             ByVal strPrdID As String, ByVal strAcctID As String, ByVal strTot As String, ByVal strWhich As String) As DataSet
        Dim intTot As Integer
        If Not Integer.TryParse(strTot, intTot) OrElse intTot <= 0 Then intTot = -1
        Return DataAccess.FnGetDataSet(strUnqID, "SAM_tClaim", "SELECT " & ClaimCols & ", CASE WHEN e.ClaimID IS NULL THEN 'N' ELSE 'Y' END AS Exported " &
            "FROM LON_tClaim c LEFT JOIN (SELECT DISTINCT ClaimID FROM LON_tClaimExport) e ON e.ClaimID = c.ClaimID " &
            "WHERE c.BrID = @b AND c.TxnDt BETWEEN @f AND @t AND (@x = '' OR c.TxnType = @x) AND (@p = '' OR c.PrdID = @p) AND (@a = '' OR c.AcctID = @a) " &
            "AND (@w = '' OR (@w = 'P') = (e.ClaimID IS NULL)) ORDER BY c.TxnDt, c.ClaimID LIMIT @n",
            "@b", strBrID, "@f", FnDateIso(strFrom), "@t", FnDateIso(strTo), "@x", If(strTxnType, ""), "@p", If(strPrdID, ""), "@a", If(strAcctID, ""),
            "@w", strWhich, "@n", intTot)
    End Function

    ''' <summary>"1" with message V802 when claims of the filter were exported already, else "-1".</summary>
    Friend Function FnValidNotExported(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFrom As String, ByVal strTo As String, ByVal strTxnType As String,
                                       ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim n As Integer = FnClaims(strUnqID, strBrID, strFrom, strTo, strTxnType, strPrdID, strAcctID, "", "").Tables(0).Select("Exported = 'Y'").Length
        If n > 0 Then Return New String() {"1", clsXMLMessage.FnAssgnMsgParam(CStr(n), New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource("V802", "", "MSG")), ""}
        Return New String() {"-1", "", ""}
    End Function

    ''' <summary>The claims of the filter (those still to export unless strWhich says otherwise, see FnClaims) as {"-1", "", rows}; rows is "&lt;NewDataSet /&gt;" when there are none.</summary>
    Friend Function FnPendingClaims(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFrom As String, ByVal strTo As String, ByVal strTxnType As String,
                                    ByVal strPrdID As String, ByVal strAcctID As String, ByVal strTot As String, Optional ByVal strWhich As String = "P") As String()
        Return New String() {"-1", "", New WELNONOFRW.FRW.TTDeveloper.StrManip().FnDSToXML(FnClaims(strUnqID, strBrID, strFrom, strTo, strTxnType, strPrdID, strAcctID, strTot, strWhich))}
    End Function

    ''' <summary>Every claim of the filter in the screen XML (table SAM_tClaim), exported or not: "-1" with the rows, "0" when there are none.</summary>
    Friend Function FnClaimDetl(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim row As DataRow = FnFirstRow(strXML, "SAM_tClaim")
        Dim ds As DataSet = FnClaims(strUnqID, FnVal(row, "Brid"), FnVal(row, "Fromdate"), FnVal(row, "Todate"), FnVal(row, "Txntype"), FnVal(row, "PRDID"), FnVal(row, "AcctID"), "", "")
        Return New String() {If(ds.Tables(0).Rows.Count = 0, "0", "-1"), "", New WELNONOFRW.FRW.TTDeveloper.StrManip().FnDSToXML(ds)}
    End Function

    ''' <summary>The claims of the filter of a request (its SAM_tClaim, at most TotNoPrint of them) that strWhich keeps (see FnClaims): by default those still to export.</summary>
    Private Function FnRequestClaims(ByVal strUnqID As String, ByVal doc As XmlDocument, Optional ByVal strWhich As String = "P") As DataTable
        Dim f As XmlNode = doc.SelectSingleNode("//DATA/SAM_tClaim")
        Dim v = Function(name As String) If(f?.SelectSingleNode(name)?.InnerText, "")
        Return FnClaims(strUnqID, v("Brid"), v("Fromdate"), v("Todate"), v("Txntype"), v("PRDID"), v("AcctID"), v("TotNoPrint"), strWhich).Tables(0)
    End Function

    ''' <summary>Records each claim of dt as exported (or printed, with no file) by the user.</summary>
    Private Sub FnMarkExported(ByVal strUnqID As String, ByVal dt As DataTable, ByVal strFile As String, ByVal strUsrID As String, ByVal strDtTime As String)
        For Each r As DataRow In dt.Rows
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tClaimExport (ClaimID, BrID, FileName, ExportedBy, ExportedDt) VALUES (@c, @b, @f, @u, @t)",
                "@c", FnVal(r, "ClaimID"), "@b", FnVal(r, "BrID"), "@f", strFile, "@u", strUsrID, "@t", strDtTime)
        Next
    End Sub

    ''' <summary>
    ''' Writes the claims still to export for the filter of the request to a CSV file in the
    ''' temporary folder, named after strKind, the user and the time, and records each claim as
    ''' exported. "-1" with the file's path and the number of claims; "0" with message V023 when no
    ''' claim is left to export. In place of the user, strUsrID "ErrorExport" writes the claims of the
    ''' filter exported already (those a checked new pay file refuses), "CalcExport" the number and
    ''' total amount of the claims still to export; neither records an export, so the pay file still
    ''' takes its claims.
    ''' </summary>
    Friend Function FnExportClaims(ByVal strUnqID As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal strKind As String) As String()
        Dim doc As New XmlDocument
        doc.LoadXml(strXML)
        Dim dt As DataTable = FnRequestClaims(strUnqID, doc, If(strUsrID = "ErrorExport", "E", "P"))
        If dt.Rows.Count = 0 Then Return FnMsgReply("0", "V023", If(doc.SelectSingleNode("//ENVVAR/evUsrBrwLang")?.InnerText, ""), "Claim")
        Dim sb As StringBuilder
        If strUsrID = "CalcExport" Then
            sb = New StringBuilder("Claims,Amount" & vbCrLf & dt.Rows.Count & "," &
                dt.Rows.Cast(Of DataRow).Sum(Function(r) Decimal.Parse(FnVal(r, "Amount"), Globalization.CultureInfo.InvariantCulture)).ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf)
        Else
            sb = New StringBuilder("ClaimID,BrID,PrdID,AcctID,TxnType,TxnDt,Payee,Amount" & vbCrLf)
            For Each r As DataRow In dt.Rows
                sb.AppendLine(String.Join(",", {"ClaimID", "BrID", "PrdID", "AcctID", "TxnType", "TxnDt", "Payee", "Amount"}.Select(Function(c) FnCsv(FnVal(r, c)))))
            Next
        End If
        Dim strFile As String = Path.Combine(Path.GetTempPath(), String.Format("{0}_{1}_{2:yyyyMMddHHmmssfff}.csv", If(String.IsNullOrEmpty(strKind), "Claims", strKind), strUsrID, DateTime.Now))
        File.WriteAllText(strFile, sb.ToString())
        If strUsrID <> "ErrorExport" AndAlso strUsrID <> "CalcExport" Then FnMarkExported(strUnqID, dt, strFile, strUsrID, strDtTime)
        Return New String() {"-1", strFile, CStr(dt.Rows.Count)}
    End Function

    ''' <summary>Records the claims still to export for the filter of the request as printed (exported with no file): "-1" with their number.</summary>
    Friend Function FnPrintClaims(ByVal strUnqID As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
        Dim doc As New XmlDocument
        doc.LoadXml(strXML)
        Dim dt As DataTable = FnRequestClaims(strUnqID, doc)
        FnMarkExported(strUnqID, dt, "", strUsrID, strDtTime)
        Return New String() {"-1", "", CStr(dt.Rows.Count)}
    End Function

    Private Function FnCsv(ByVal s As String) As String
        Return If(s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0, """" & s.Replace("""", """""") & """", s)
    End Function

    ''' <summary>
    ''' Undoes the exports of the record branch in strScrMVal ("operating branch|record branch"), so
    ''' its claims can be exported again: "-1", or "0" with message V023 when it has none.
    ''' </summary>
    Friend Function FnDeleteExports(ByVal strUnqID As String, ByVal strScrMVal As String) As String()
        Dim parts() As String = If(strScrMVal, "").Split("|"c)
        Dim n As Integer = DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tClaimExport WHERE BrID = @b", "@b", parts(parts.Length - 1))
        If n = 0 Then Return FnMsgReply("0", "V023", "", "Export")
        Return New String() {"-1", ""}
    End Function
End Module
