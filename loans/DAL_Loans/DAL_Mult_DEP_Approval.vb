Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_Loans
    ''' <summary>
    ''' The approval of claims in bulk (OM_Mult_DEP_APPROVAL): a maker sends the claims of a period
    ''' still to export for approval (C); another user approves (A) or rejects (R_1, R_2) them. The
    ''' state of each claim is kept in LON_tClaimApprv.
    ''' </summary>
    Public Class DAL_Mult_DEP_Approval
        Inherits DAL_ClaimPrint

        ''' <summary>"1" with the reason when claims of the filter were exported already, else "-1".</summary>
        Public Overloads Function FnValidChqprint(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFromDate As String, ByVal strToDate As String, ByVal strTxnType As String,
                                                  ByVal strTot As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strMode As String) As String()
            Return FnValidNotExported(strUnqID, strBrID, strFromDate, strToDate, strTxnType, strPrdID, strAcctID)
        End Function

        ''' <summary>
        ''' {"-1", "", rows}. In mode "M" the claims of the period of the branch strBrID that were sent
        ''' for approval and wait for it; else the claims of the branch still to export that were not
        ''' sent. At most strTot of them.
        ''' </summary>
        Public Function FnFetchChqprint(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFromDate As String, ByVal strToDate As String, ByVal strTxnType As String,
                                        ByVal strTot As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strCBObank As String, ByVal strMode As String) As String()
            Dim ds As DataSet
            If strMode = "M" Then
                Dim intTot As Integer
                If Not Integer.TryParse(strTot, intTot) OrElse intTot <= 0 Then intTot = -1
                ds = DataAccess.FnGetDataSet(strUnqID, "SAM_tClaim", "SELECT c.ClaimID, c.BrID, c.PrdID, c.AcctID, c.TxnType, c.TxnDt, c.Payee, c.Amount FROM LON_tClaim c " &
                    "JOIN LON_tClaimApprv a ON a.ClaimID = c.ClaimID WHERE a.Status = 'C' AND a.BrID = @b AND c.TxnDt BETWEEN @f AND @t AND (@x = '' OR c.TxnType = @x) " &
                    "AND (@p = '' OR c.PrdID = @p) AND (@a = '' OR c.AcctID = @a) ORDER BY c.TxnDt, c.ClaimID LIMIT @n",
                    "@b", strBrID, "@f", FnDateIso(strFromDate), "@t", FnDateIso(strToDate), "@x", If(strTxnType, ""), "@p", If(strPrdID, ""), "@a", If(strAcctID, ""), "@n", intTot)
            Else
                ds = FnClaims(strUnqID, strBrID, strFromDate, strToDate, strTxnType, strPrdID, strAcctID, "", "P")
                For Each r As DataRow In ds.Tables(0).Select()
                    If FnSent(strUnqID, FnVal(r, "ClaimID")) Then ds.Tables(0).Rows.Remove(r)
                Next
                Dim intTot As Integer
                While Integer.TryParse(strTot, intTot) AndAlso intTot > 0 AndAlso ds.Tables(0).Rows.Count > intTot
                    ds.Tables(0).Rows.RemoveAt(ds.Tables(0).Rows.Count - 1)
                End While
            End If
            Return New String() {"-1", "", New StrManip().FnDSToXML(ds)}
        End Function

        Private Function FnSent(ByVal strUnqID As String, ByVal strClaimID As String) As Boolean
            Return DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tClaimApprv WHERE ClaimID = @c AND Status IN ('C', 'A')", "@c", strClaimID) IsNot Nothing
        End Function

        ''' <summary>
        ''' One step of the approval for the claims of the request's filter (its SAM_tClaim): C sends
        ''' those still to export and not sent yet; A approves, R_1 and R_2 reject those that wait
        ''' for approval and that another user sent. "-1" with the text telling how many claims it
        ''' took, or "0" with message V806 when it took none.
        ''' </summary>
        Public Function FnSave_Approvar_1(ByVal strUnqID As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal strOperation As String) As String()
            Dim doc As New XmlDocument
            doc.LoadXml(strXML)
            Dim f As XmlNode = doc.SelectSingleNode("//DATA/SAM_tClaim")
            Dim v = Function(name As String) If(f?.SelectSingleNode(name)?.InnerText, "")
            Dim claims As DataTable = FnClaims(strUnqID, v("Brid"), v("Fromdate"), v("Todate"), v("Txntype"), v("PRDID"), v("AcctID"), "", If(strOperation = "C", "P", "")).Tables(0)
            Dim n As Integer = 0
            For Each r As DataRow In claims.Rows
                If strOperation = "C" Then
                    If FnSent(strUnqID, FnVal(r, "ClaimID")) Then Continue For
                    n += DataAccess.FnExecute(strUnqID, "INSERT OR REPLACE INTO LON_tClaimApprv (ClaimID, BrID, Status, MkrBy, MkrDt) VALUES (@c, @b, 'C', @u, @t)",
                        "@c", FnVal(r, "ClaimID"), "@b", FnVal(r, "BrID"), "@u", strUsrID, "@t", strDtTime)
                Else
                    n += DataAccess.FnExecute(strUnqID, "UPDATE LON_tClaimApprv SET Status = @s, ChkBy = @u, ChkDt = @t WHERE ClaimID = @c AND Status = 'C' AND MkrBy <> @u",
                        "@s", If(strOperation = "A", "A", strOperation), "@u", strUsrID, "@t", strDtTime, "@c", FnVal(r, "ClaimID"))
                End If
            Next
            Dim strCode As String = If(n = 0, "V806", If(strOperation = "C", "V803", If(strOperation = "A", "V804", "V805")))
            Return New String() {If(n = 0, "0", "-1"), clsXMLMessage.FnAssgnMsgParam(CStr(n), New StrManip().FNReadResource(strCode, "", "MSG"))}
        End Function
    End Class
End Namespace
