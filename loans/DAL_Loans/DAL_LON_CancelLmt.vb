Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>
    ''' Cancellation of the undrawn limit of a loan account, or a part payment (Purpose "Part
    ''' Payment"), kept in LON_tLmtCancel (one per account, copies in LON_tLmtCancel_H). The figures
    ''' come from the account (LON_tInstEnt): the amount cancelled is the sanction not yet drawn.
    ''' </summary>
    Public Class DAL_LON_CancelLmt
        Public Property ScrXmlSchema As String

        Private Const Key As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a"
        Private Const Stored As String = "SELECT BrID, PrdID, AcctID, Purpose, SancAmt, LnAmt, EMI, ROI, Tenure, LnCancelAmt, RevTenure AS REVTENURERYRS, RevEMI AS REVEMI, " &
            "OsAmt AS Osamt, SchOsAmt AS SchOsamt, SchBeginDt FROM "

        ''' <summary>"-1" with the figures of a limit cancellation from the account: SancAmt, LnAmt, EMI, ROI, Tenure, Osamt, SchOsamt, SchBeginDt, LnCancelAmt the undrawn sanction, and the revised tenure and EMI (those of the drawn amount); "1" with V023 when there is no such account.</summary>
        Public Function FnLngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim r() As String = FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT SanctionAmt AS SancAmt, LnAmt, EMI, ROI, Tenure, " &
                "CAST(COALESCE(SanctionAmt, 0) AS REAL) - CAST(COALESCE(LnAmt, 0) AS REAL) AS LnCancelAmt, Tenure AS REVTENURERYRS, EMI AS REVEMI, OsAmt AS Osamt, OsAmt AS SchOsamt, SchBeginDt " &
                "FROM LON_tInstEnt" & Key, "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
            Return New String() {If(r(0) = "-1", "-1", "1"), r(1)}
        End Function

        ''' <summary>
        ''' "-1" with the figures of a part payment from the account, as FnLngetdata, the amount
        ''' (LnCancelAmt) left blank for the user: SchOsamt the balance that the account's schedule
        ''' (LnAmt over Tenure months at ROI from SchBeginDt, ClsDAL_RepayCalc) leaves after the
        ''' installments due by today, REVTENURERYRS the installments left, REVEMI the installment
        ''' that repays the outstanding (Osamt) over them, SchBeginDt the due date of the next one.
        ''' </summary>
        Public Function FnLngetprepaydata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim r() As String = FnLngetdata(strUnqID, strBrID, strPrdID, strAcctID)
            If r(0) <> "-1" Then Return r
            Dim ds As DataSet = New StrManip().FnXMLToDS(r(1)), row As DataRow = ds.Tables(0).Rows(0)
            Dim calc As New DALCommon.ClsDAL_RepayCalc, inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Dim dtBegin As Date = Date.ParseExact(FnVal(row, "SchBeginDt"), "dd/MM/yyyy", inv)
            Dim sch() As String = calc.FnRepaymentList("EFI", Val(FnVal(row, "LnAmt")), 0, CInt(Val(FnVal(row, "Tenure"))), 0, Val(FnVal(row, "ROI")), "M", dtBegin.Year, dtBegin.Month)
            If sch(0) <> "-1" Then Return sch
            Dim rows As DataRowCollection = New StrManip().FnXMLToDS(sch(2)).Tables(0).Rows
            Dim k As Integer = rows.Cast(Of DataRow).Count(Function(d) Date.ParseExact(CStr(d("DueDate")), "dd/MM/yyyy", inv) <= Date.Today)
            row("LnCancelAmt") = ""
            row("SchOsamt") = If(k = 0, FnVal(row, "LnAmt"), rows(k - 1)("Balance"))
            row("REVTENURERYRS") = rows.Count - k
            row("REVEMI") = FnVal(New StrManip().FnXMLToDS(calc.FnCalcRepayments("EFI", Val(FnVal(row, "Osamt")), 0, rows.Count - k, 0, Val(FnVal(row, "ROI")), "M")(1)).Tables(0).Rows(0), "RestRpyMntAmt")
            row("SchBeginDt") = If(k < rows.Count, rows(k)("DueDate"), "")
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>"-1" with the account's stored cancellation, or, when it has none, the figures from the account (FnLngetdata).</summary>
        Public Function FnLngetCanceldata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim r() As String = FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "SAM_tERT", Stored & "LON_tLmtCancel" & Key, "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
            Return If(r(0) = "-1", r, FnLngetdata(strUnqID, strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>The account's stored cancellation as the screen shows it ("-1"); "1" with V023 when it has none.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnScreenReply(DataAccess.FnGetDataSet(strUnqID, "SAM_tERT", String.Format(Screen, "LON_tLmtCancel") & Key, "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
        End Function

        ''' <summary>A copy from the history by its key ("-1"), as the screen shows it; "1" with V023 when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnScreenReply(DataAccess.FnGetDataSet(strUnqID, "SAM_tERT", String.Format(Screen, "LON_tLmtCancel_H") & " WHERE HistID = @h", "@h", strHistID))
        End Function

        ''' <summary>
        ''' Writes the approved cancellation of the SAM_tERT row of strXML and applies it to the
        ''' account: a limit cancellation lowers the sanction by LnCancelAmt, a part payment the
        ''' outstanding; the account takes the revised EMI and tenure. lngRetn 1 keeps a copy in the
        ''' history. "0" with V023 when there is no such account.
        ''' </summary>
        Public Function FnUpdLONAct(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Object,
                                    ByVal strAuth As String, ByVal lngRetn As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Dim row As DataRow = FnFirstRow(strXML, "SAM_tERT")
            Dim prms() As Object = {"@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID"), "@pu", FnVal(row, "Purpose"), "@c", FnVal(row, "LnCancelAmt"),
                "@e", FnVal(row, "REMI"), "@n", FnVal(row, "RTEN"), "@u", strUsrID, "@t", strDtTime}
            Dim col As String = If(FnVal(row, "Purpose") = "Part Payment", "OsAmt", "SanctionAmt")
            If DataAccess.FnExecute(strUnqID, "UPDATE LON_tInstEnt SET " & col & " = CAST(COALESCE(" & col & ", 0) AS REAL) - CAST(@c AS REAL), EMI = COALESCE(NULLIF(@e, ''), EMI), " &
                    "Tenure = COALESCE(NULLIF(@n, ''), Tenure), LstModBy = @u, LstModDt = @t" & Key, prms) = 0 Then Return FnMsgReply("0", "V023", strLang, "Account")
            DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tLmtCancel" & Key, prms)
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tLmtCancel (BrID, PrdID, AcctID, Purpose, SancAmt, LnAmt, EMI, ROI, Tenure, LnCancelAmt, RevTenure, RevEMI, OsAmt, SchOsAmt, SchBeginDt, " &
                "Approved, LstModBy, LstModDt) VALUES (@b, @p, @a, @pu, @sa, @la, @ee, @r, @te, @c, @n, @e, @o, @so, @sd, @ap, @u, @t)",
                prms.Concat({"@sa", FnVal(row, "SancAmt"), "@la", FnVal(row, "LnAmt"), "@ee", FnVal(row, "ExEMI"), "@r", FnVal(row, "ExROI"), "@te", FnVal(row, "ExTenr"),
                "@o", FnVal(row, "Osamt"), "@so", FnVal(row, "SchOsamt"), "@sd", FnVal(row, "SchBeginDt"), "@ap", If(strAuth = "N", "Y", "N")}).ToArray())
            If lngRetn = 1 Then
                DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tLmtCancel_H (BrID, PrdID, AcctID, Purpose, SancAmt, LnAmt, EMI, ROI, Tenure, LnCancelAmt, RevTenure, RevEMI, OsAmt, SchOsAmt, " &
                    "SchBeginDt, Approved, LstModBy, LstModDt) SELECT BrID, PrdID, AcctID, Purpose, SancAmt, LnAmt, EMI, ROI, Tenure, LnCancelAmt, RevTenure, RevEMI, OsAmt, SchOsAmt, " &
                    "SchBeginDt, Approved, LstModBy, LstModDt FROM LON_tLmtCancel" & Key, prms)
            End If
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Removes the stored cancellation of the account strScrMVal ("BrID|PrdID|AcctID") "0" with V023 when it has none.</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strAuth As String, ByVal blnPf As Boolean) As String()
            Dim k() As String = (strScrMVal & "||").Split("|"c)
            If DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tLmtCancel" & Key, "@b", k(0), "@p", k(1), "@a", k(2)) = 0 Then Return FnMsgReply("0", "V023", "", "Record")
            Return New String() {"-1", ""}
        End Function

        Private Const Screen As String = "SELECT BrID, PrdID, AcctID, Purpose, SancAmt, LnAmt, EMI AS ExEMI, ROI AS ExROI, Tenure AS ExTenr, LnCancelAmt, RevTenure AS RTEN, RevEMI AS REMI, " &
            "OsAmt AS Osamt, SchOsAmt AS SchOsamt, SchBeginDt FROM {0}"

        ''' <summary>"-1" with the rows, "1" with V023 when there are none.</summary>
        Private Shared Function FnScreenReply(ByVal ds As DataSet) As String()
            Dim r() As String = FnRowsReply(ds, "")
            Return New String() {If(r(0) = "-1", "-1", "1"), r(1)}
        End Function
    End Class
End Namespace
