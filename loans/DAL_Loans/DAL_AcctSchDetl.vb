Imports System.Globalization
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_Loans
    ''' <summary>
    ''' The revisions of a loan account's repayment schedule (LON_tAcctSchDetl, history in
    ''' LON_tAcctSchDetl_H): a revision RevID of an account on a date, for a purpose (Rephase,
    ''' ROIChange, EMIChange, Foreclosure, Regularise), with the revised amount, tenure, expiry and
    ''' rate variance and the installment amounts. Approved "Y" once a checker passed it;
    ''' SendToEdit "Y" while a change waits, "R" after one was rejected. Dates go to and from the
    ''' screen as dd-MM-yyyy.
    ''' </summary>
    Public Class DAL_AcctSchDetl
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private Const AcctKey As String = "BrID = @b AND PrdID = @p AND AcctID = @a"
        Private Const RevKey As String = AcctKey & " AND RevID = @r"

        ''' <summary>
        ''' The account as the screen shows it for a revision: the loan (amount, tenure, dates,
        ''' variance), its balances, the product (its description as PrdName and Scheme), and, from
        ''' the approved revisions, the previous revision date and the current installment, rate and
        ''' tenure; the revision RevID's own date and purpose when it exists. strMnuID is the
        ''' caller's menu.
        ''' </summary>
        Public Function FnFetchAcctSchDetl(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                           ByVal strOprtn As String, ByVal strRevID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tAcctSchDetl", "SELECT i.LnAmt, i.TenureDays, i.TenureMonths, i.OpeningDt, i.ExpiryDt, i.IntVariance, i.IntVarRate, " &
                "i.SplRateID, i.MemLName AS AcctName, i.RepayStDt AS EMIStDt, p.PrdDesc AS PrdName, p.PrdDesc AS Scheme, COALESCE(b.TotOs, '0') AS TotOs, b.LstDmdDt, b.NxtDmdDt, " &
                "COALESCE(b.AdvColln, '0') AS AdvColln, COALESCE(b.TotPrinDueFrm, '0') AS TotPrinDueFrm, b.DmdStarted, b.EMIAmt FROM LON_tInstEnt i " &
                "LEFT JOIN LON_tPrdMst p ON p.PrdID = i.PrdID LEFT JOIN LON_tAcctBaln b ON b.BrID = i.BrID AND b.PrdID = i.PrdID AND b.AcctID = i.AcctID " &
                "WHERE i.BrID = @b AND i.PrdID = @p AND i.AcctID = @a AND i.Approved = 'Y'", "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Dim dt As DataTable = ds.Tables(0)
            If dt.Rows.Count = 0 Then Return FnRowsReply(ds, "")
            For Each c As String In {"PreviousRevisedDate", "RevDate", "Purpose", "CurrEMI", "CurROI", "CurTenure"}
                dt.Columns.Add(c, GetType(String))
            Next
            Dim row As DataRow = dt.Rows(0)
            Dim last As DataRow = FnLastRev(strUnqID, strBrID, strPrdID, strAcctID, True)
            Dim rev As DataRow = FnRevRow(strUnqID, strBrID, strPrdID, strAcctID, strRevID)
            row("PreviousRevisedDate") = If(last Is Nothing, FnVal(row, "OpeningDt"), FnVal(last, "RevDate"))
            row("RevDate") = FnVal(rev, "RevDate")
            row("Purpose") = FnVal(rev, "PurPose")
            row("CurrEMI") = If(last Is Nothing, FnVal(row, "EMIAmt"), FnInstallment(last))
            row("CurROI") = Convert.ToString(DataAccess.FnScalar(strUnqID, "SELECT NetROI FROM LON_tIntRateDetl WHERE " & AcctKey & " ORDER BY RowID DESC LIMIT 1",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
            row("CurTenure") = If(last Is Nothing, FnVal(row, "TenureMonths"), FnVal(last, "RevMonths"))
            For Each c As String In {"OpeningDt", "ExpiryDt", "EMIStDt", "LstDmdDt", "NxtDmdDt", "PreviousRevisedDate", "RevDate"}
                row(c) = FnDateScr(row(c))
            Next
            Return FnDSReply(ds)
        End Function

        ''' <summary>As above, for a caller that gives no menu.</summary>
        Public Function FnFetchAcctSchDetl(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                           ByVal strOprtn As String, ByVal strRevID As String) As String()
            Return FnFetchAcctSchDetl(strUnqID, "", strBrID, strPrdID, strAcctID, strOprtn, strRevID)
        End Function

        ''' <summary>
        ''' Whether a revision may be made on the date: first cell "NV" when the account is no
        ''' approved open loan, "Y" when collections were received on it in the date's month, else
        ''' "N"; with the account's closing date (dtclosed).
        ''' </summary>
        Public Function FnChkAcctColl(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                      ByVal strDate As String) As String()
            Dim acct As DataSet = DataAccess.FnGetDataSet(strUnqID, "Acct", "SELECT ClosedDt FROM LON_tInstEnt WHERE " & AcctKey & " AND Approved = 'Y'",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Dim code As String, closed As String = ""
            If acct.Tables(0).Rows.Count = 0 OrElse FnVal(acct.Tables(0).Rows(0), "ClosedDt") <> "" Then
                code = "NV"
                If acct.Tables(0).Rows.Count > 0 Then closed = FnVal(acct.Tables(0).Rows(0), "ClosedDt")
            Else
                Dim month As String = Left(FnDateIso(strDate), 7)
                code = If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tDemand WHERE " & AcctKey & " AND substr(DemandDt, 1, 7) = @m AND PaidAmt > 0",
                    "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@m", month) Is Nothing, "N", "Y")
            End If
            Return FnDSReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT @c AS errcode, @d AS dtclosed", "@c", code, "@d", closed))
        End Function

        ''' <summary>
        ''' Whether the account's revisions let a new one be made on the date: first cell "AN" when
        ''' one waits for approval, "AY" when an approved one was made on that date, else "N".
        ''' </summary>
        Public Function FnChkAcctExst(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                      ByVal strDate As String) As String()
            Dim code As String = "N"
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tAcctSchDetl WHERE " & AcctKey & " AND Approved <> 'Y' AND SendToEdit = 'Y'",
                    "@b", strBrID, "@p", strPrdID, "@a", strAcctID) IsNot Nothing Then
                code = "AN"
            ElseIf DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tAcctSchDetl WHERE " & AcctKey & " AND Approved = 'Y' AND RevDate = @d",
                    "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@d", FnDateScr(strDate)) IsNot Nothing Then
                code = "AY"
            End If
            Return FnDSReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT @c AS errcode", "@c", code))
        End Function

        ''' <summary>The names of the branch, the product and the account holder.</summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tAcctSchDetl", "SELECT g.BrName, p.PrdDesc, i.MemLName AS AccountName FROM LON_tInstEnt i " &
                "LEFT JOIN SAM_tBrMst g ON g.BrID = i.BrID LEFT JOIN LON_tPrdMst p ON p.PrdID = i.PrdID WHERE i.BrID = @b AND i.PrdID = @p AND i.AcctID = @a",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>The account's current installment (EMIAmt): that of its latest approved revision, else its balance record's.</summary>
        Public Function FnFetchEMI(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim last As DataRow = FnLastRev(strUnqID, strBrID, strPrdID, strAcctID, True)
            Dim emi As Object = If(last Is Nothing, DataAccess.FnScalar(strUnqID, "SELECT EMIAmt FROM LON_tAcctBaln WHERE " & AcctKey, "@b", strBrID, "@p", strPrdID, "@a", strAcctID),
                FnInstallment(last))
            If emi Is Nothing Then Return FnMsgReply("0", "V023", "", "EMI")
            Return FnDSReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT @e AS EMIAmt", "@e", emi))
        End Function

        ''' <summary>The approval state of a revision: SendToEdit, LstModBy, LstModDt.</summary>
        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strRevID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tAcctSchDetl", "SELECT SendToEdit, LstModBy, LstModDt FROM LON_tAcctSchDetl WHERE " & RevKey,
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@r", strRevID), "")
        End Function

        ''' <summary>"-1" when the revision is the latest of its account, so it may be modified; else "0".</summary>
        Public Function Fn_ForModify(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strRevID As String) As String
            Dim latest As Object = DataAccess.FnScalar(strUnqID, "SELECT RevID FROM LON_tAcctSchDetl WHERE AcctID = @a ORDER BY RowID DESC LIMIT 1", "@a", strAcctID)
            Return If(latest IsNot Nothing AndAlso CStr(latest) = strRevID, "-1", "0")
        End Function

        ''' <summary>"0" when the account has the revision, so it may be viewed; else "1".</summary>
        Public Function Fn_ForView(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strRevID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tAcctSchDetl WHERE AcctID = @a AND RevID = @r", "@a", strAcctID, "@r", strRevID) Is Nothing, "1", "0")
        End Function

        ''' <summary>"-1" when the revision is the latest of its account (a delete or change acts on the latest only); else "0".</summary>
        Public Function FnAcctSchseditChk(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object, ByVal strRevID As Object) As String
            Dim last As DataRow = FnLastRev(strUnqID, CStr(strBrID), CStr(strPrdID), CStr(strAcctID), False)
            Return If(last IsNot Nothing AndAlso FnVal(last, "RevID") = CStr(strRevID), "-1", "0")
        End Function

        ''' <summary>A revision from the history by its key (LON_tAcctSchDetl), with the account's loan (LON_tInstEnt, its dates dd-MM-yyyy).</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tAcctSchDetl", "SELECT * FROM LON_tAcctSchDetl_H WHERE HistID = @h", "@h", strHistID)
            If ds.Tables(0).Rows.Count = 0 Then Return FnRowsReply(ds, "")
            Dim h As DataRow = ds.Tables(0).Rows(0)
            FnAddTable(ds, DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT LnAmt, TenureDays, TenureMonths, OpeningDt, ExpiryDt, IntVariance, IntVarRate, SplRateID " &
                "FROM LON_tInstEnt WHERE " & AcctKey, "@b", FnVal(h, "BrID"), "@p", FnVal(h, "PrdID"), "@a", FnVal(h, "AcctID")))
            For Each r As DataRow In ds.Tables("LON_tInstEnt").Rows
                r("OpeningDt") = FnDateScr(r("OpeningDt")) : r("ExpiryDt") = FnDateScr(r("ExpiryDt"))
            Next
            Return FnDSReply(ds)
        End Function

        ''' <summary>
        ''' The term in months that a rephased schedule runs from the date: the revised tenure
        ''' strRevMonths (the account's tenure when blank) less the months run since the account
        ''' opened; not below 0.
        ''' </summary>
        Public Function FngetRephTerm(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal dtDate As Date,
                                      ByVal strRevMonths As Object) As String
            Dim acct As DataSet = DataAccess.FnGetDataSet(strUnqID, "Acct", "SELECT OpeningDt, TenureMonths FROM LON_tInstEnt WHERE " & AcctKey,
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            If acct.Tables(0).Rows.Count = 0 Then Return "0"
            Dim row As DataRow = acct.Tables(0).Rows(0)
            Dim total As Double = FnNum(If(Convert.ToString(strRevMonths).Trim() = "", FnVal(row, "TenureMonths"), strRevMonths))
            Dim run As Long = DateDiff(DateInterval.Month, FnDateOf(FnVal(row, "OpeningDt")), dtDate)
            Return Math.Max(0, CLng(total) - run).ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Inserts the revision of strXML (LON_tAcctSchDetl, its installment amounts from TBLCONTROL
        ''' where the row lacks them) with the approval flags given; "0" with E002 when the revision
        ''' exists. intHist 1 copies it into the history; an approved ROIChange records its rate.
        ''' </summary>
        Public Function FnInsAcctSchDetl(ByVal strUnqID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal strApp As String,
                                         ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal AllowOverride As String, ByVal strMnuID As String, ByVal strOprtn As String,
                                         ByVal strLang As String, ByVal strChkApp As String, ByVal strIRId As String, ByVal strIRSrc As String, ByVal strPurpose As String) As String()
            Dim ds As DataSet = FnScrDS(strXML)
            Dim row As DataRow = FnFirstRow(ds.Tables("LON_tAcctSchDetl"))
            Dim k() As Object = FnKeyPrms(row)
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tAcctSchDetl WHERE " & RevKey, k) IsNot Nothing Then Return FnMsgReply("0", "E002", strLang, "")
            Dim extra As Dictionary(Of String, String) = FnAmounts(row, FnFirstRow(ds.Tables("TBLCONTROL")))
            extra("Approved") = strApp : extra("SendToEdit") = strSendToEdit : extra("LstModBy") = strUsrID : extra("LstModDt") = strLogDt
            If strIRId <> "" Then extra("IRId") = strIRId : extra("IRSrc") = strIRSrc
            If FnInsRow(strUnqID, "LON_tAcctSchDetl", row, extra) = 0 Then Return FnMsgReply("0", "E002", strLang, "")
            If intHist = 1 Then FnHistCopy(strUnqID, "LON_tAcctSchDetl", RevKey, k)
            If strApp = "Y" Then FnRevRate(strUnqID, ds, row, strPurpose, strLogDt, strUsrID)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Writes a change of a revision. With SendToEdit "N" the values of strXML (and the rate
        ''' record IRId of source IRSrc) are written and the revision is approved; with "Y" (a change
        ''' queued for approval) or "R" only the flag and the stamp. "0" with V023 when there is no
        ''' such revision; intHist 1 copies it into the history; an approved ROIChange records its
        ''' rate. strMnuRecID is the caller's menu.
        ''' </summary>
        Public Function FnUPDAcctSchDetl(ByVal strUnqID As String, ByVal strMnuRecID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String,
                                         ByVal AllowOverride As String, ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMnuID As String, ByVal strOprtn As String,
                                         ByVal strLang As String, ByVal strChkApp As String, ByVal strIRId As String, ByVal strIRSrc As String, ByVal strPurpose As String) As String()
            Dim ds As DataSet = FnScrDS(strXML)
            Dim row As DataRow = FnFirstRow(ds.Tables("LON_tAcctSchDetl"))
            Dim k() As Object = FnKeyPrms(row)
            Dim n As Integer
            If strSendToEdit = "N" Then
                Dim extra As Dictionary(Of String, String) = FnAmounts(row, FnFirstRow(ds.Tables("TBLCONTROL")))
                extra("Approved") = "Y" : extra("SendToEdit") = "N" : extra("LstModBy") = strUsrID : extra("LstModDt") = strLogDt
                If strIRId <> "" Then extra("IRId") = strIRId : extra("IRSrc") = strIRSrc
                n = FnUpdRow(strUnqID, "LON_tAcctSchDetl", row, extra, "BrID", "PrdID", "AcctID", "RevID")
            Else
                n = DataAccess.FnExecute(strUnqID, "UPDATE LON_tAcctSchDetl SET SendToEdit = @s, LstModBy = @u, LstModDt = @t WHERE " & RevKey,
                    k.Concat(New Object() {"@s", strSendToEdit, "@u", strUsrID, "@t", strLogDt}).ToArray())
            End If
            If n = 0 Then Return FnMsgReply("0", "V023", strLang, "Record")
            If intHist = 1 Then FnHistCopy(strUnqID, "LON_tAcctSchDetl", RevKey, k)
            If strSendToEdit = "N" Then FnRevRate(strUnqID, ds, row, strPurpose, strLogDt, strUsrID)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>An approved revision of the rate (ROIChange) records its rate (TBLCONTROL.ProROI) for the account from its effective date.</summary>
        Private Sub FnRevRate(ByVal strUnqID As String, ByVal ds As DataSet, ByVal row As DataRow, ByVal strPurpose As String, ByVal strLogDt As String, ByVal strUsrID As String)
            If strPurpose <> "ROIChange" Then Return
            Dim roi As Double = FnNum(FnVal(FnFirstRow(ds.Tables("TBLCONTROL")), "ProROI"))
            Call New DAL_AcctCreation().FnInsIntRateDetl(strUnqID, FnVal(row, "BrID"), FnVal(row, "PrdID"), FnVal(row, "AcctID"), FnVal(row, "EffDate"), roi, roi, strLogDt, strUsrID)
        End Sub

        ''' <summary>Deletes a revision; "0" with V023 when there is none.</summary>
        Public Function FnDelAcctSchdetl(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As Object,
                                         ByVal strPrdID As Object, ByVal strAcctID As Object, ByVal strRevID As Object, ByVal strLang As String) As String()
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tAcctSchDetl WHERE " & RevKey, "@b", CStr(strBrID), "@p", CStr(strPrdID), "@a", CStr(strAcctID), "@r", CStr(strRevID))
            If n = 0 Then Return FnMsgReply("0", "V023", strLang, "Record")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>The account's latest revision (approved only, when asked), or Nothing.</summary>
        Private Function FnLastRev(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal blnApproved As Boolean) As DataRow
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Rev", "SELECT * FROM LON_tAcctSchDetl WHERE " & AcctKey & If(blnApproved, " AND Approved = 'Y'", "") &
                " ORDER BY RowID DESC LIMIT 1", "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return If(ds.Tables(0).Rows.Count = 0, Nothing, ds.Tables(0).Rows(0))
        End Function

        Private Function FnRevRow(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strRevID As String) As DataRow
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Rev", "SELECT RevDate, PurPose FROM LON_tAcctSchDetl WHERE " & RevKey,
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@r", Convert.ToString(strRevID))
            Return If(ds.Tables(0).Rows.Count = 0, Nothing, ds.Tables(0).Rows(0))
        End Function

        ''' <summary>The installment a revision set: its EFI, else its later months' amount, else its principal part.</summary>
        Private Shared Function FnInstallment(ByVal rev As DataRow) As String
            For Each c As String In {"EFI", "RestMonInstAmt", "PrinRepayamt"}
                If FnNum(FnVal(rev, c)) <> 0 Then Return FnVal(rev, c)
            Next
            Return "0"
        End Function

        ''' <summary>The installment amounts (EFI, PrinRepayamt, FirstmonInstAmt, RestMonInstAmt) that the row lacks, from the control table.</summary>
        Private Shared Function FnAmounts(ByVal row As DataRow, ByVal ctl As DataRow) As Dictionary(Of String, String)
            Dim extra As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each c As String In {"EFI", "PrinRepayamt", "FirstmonInstAmt", "RestMonInstAmt"}
                If FnVal(row, c) = "" AndAlso FnVal(ctl, c) <> "" Then extra(c) = FnVal(ctl, c)
            Next
            Return extra
        End Function

        Private Shared Function FnKeyPrms(ByVal row As DataRow) As Object()
            Return New Object() {"@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID"), "@r", FnVal(row, "RevID")}
        End Function

        ''' <summary>The tables of a screen XML (its DATA) or of a DataSet's XML.</summary>
        Private Shared Function FnScrDS(ByVal strXML As String) As DataSet
            Dim ds As DataSet = Nothing
            If strXML.TrimStart().StartsWith("<SCREEN", StringComparison.OrdinalIgnoreCase) Then
                Dim dsEnv As DataSet = Nothing, err As String = ""
                Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, err)
                Return ds
            End If
            Return New StrManip().FnXMLToDS(strXML)
        End Function
    End Class
End Namespace
