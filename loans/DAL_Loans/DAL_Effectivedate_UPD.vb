Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>
    ''' Updates of the effective date and terms of the deposit held as security for a loan account
    ''' (LON_tSecDetl), kept in LON_tEffDtUpd (one per account, copies in LON_tEffDtUpd_H).
    ''' </summary>
    Public Class DAL_Effectivedate_UPD
        Public Property ScrXmlSchema As String

        Private Const Key As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a"
        Private Const Screen As String = "SELECT BrID, PrdID, AcctID, Effectivedt, DepAmt AS depamt, PerdMnth AS perdmnth, MatDt AS matdt, ROI, Freq AS freq, MatAmt AS matamt, " &
            "MatAmtChk AS matamtchk, SecId, PropId, RezVal FROM {0}"
        Private Const Cols As String = "BrID, PrdID, AcctID, Effectivedt, DepAmt, PerdMnth, MatDt, ROI, Freq, MatAmt, MatAmtChk, SecId, PropId, RezVal"

        ''' <summary>"-1" with the account's security (SecId, PropId, RezVal); "1" with V023 when it has none.</summary>
        Public Function FnLngetSecValdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnReply(DataAccess.FnGetDataSet(strUnqID, "LON_tSecDetl", "SELECT SecID AS SecId, PropId, RezVal FROM LON_tSecDetl" & Key & " ORDER BY SecID LIMIT 1",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
        End Function

        ''' <summary>"-1" with the account's stored update as the screen shows it; "1" with V023 when it has none.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnReply(DataAccess.FnGetDataSet(strUnqID, "SAM_tERT", String.Format(Screen, "LON_tEffDtUpd") & Key, "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
        End Function

        ''' <summary>"-1" with a copy from the history by its key; "1" with V023 when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnReply(DataAccess.FnGetDataSet(strUnqID, "SAM_tERT", String.Format(Screen, "LON_tEffDtUpd_H") & " WHERE HistID = @h", "@h", strHistID))
        End Function

        ''' <summary>"-1" when the maturity date (matdt) of the SAM_tERT row of strXML falls after its Effectivedt (both dd/MM/yyyy); "1" when not; "0" with V017 when either is missing or no date.</summary>
        Public Function FnValidateMatDt(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim row As DataRow = FnFirstRow(strXML, "SAM_tERT")
            Dim d(1) As Date
            Dim cols() As String = {"Effectivedt", "matdt"}
            For i As Integer = 0 To 1
                If Not Date.TryParseExact(FnVal(row, cols(i)), "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d(i)) Then
                    Return FnMsgReply("0", "V017", "", cols(i))
                End If
            Next
            Return New String() {If(d(1) > d(0), "-1", "1"), ""}
        End Function

        ''' <summary>Writes the approved update of the SAM_tERT row of strXML, applies it to the account's security and keeps a copy in the history; "0" with V023 when the account has no security.</summary>
        Public Function FnLneffdt_INS(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim row As DataRow = FnFirstRow(strXML, "SAM_tERT")
            Dim prms() As Object = {"@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID"), "@e", FnVal(row, "Effectivedt"), "@da", FnVal(row, "depamt"),
                "@pm", FnVal(row, "perdmnth"), "@md", FnVal(row, "matdt"), "@r", FnVal(row, "ROI"), "@f", FnVal(row, "freq"), "@ma", FnVal(row, "matamt"), "@mc", FnVal(row, "matamtchk"),
                "@s", FnVal(row, "SecId"), "@pi", FnVal(row, "PropId"), "@rv", FnVal(row, "RezVal")}
            If DataAccess.FnExecute(strUnqID, "UPDATE LON_tSecDetl SET DepEffDt = @e, DepAmt = @da, PerdMnth = @pm, MatDt = @md, ROI = @r, IntFreq = @f, MatAmt = @ma" & Key &
                " AND (@s = '' OR SecID = @s)", prms) = 0 Then Return FnMsgReply("0", "V023", "", "Security")
            DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tEffDtUpd" & Key, prms)
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tEffDtUpd (" & Cols & ") VALUES (@b, @p, @a, @e, @da, @pm, @md, @r, @f, @ma, @mc, @s, @pi, @rv)", prms)
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tEffDtUpd_H (" & Cols & ") SELECT " & Cols & " FROM LON_tEffDtUpd" & Key, prms)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Removes the stored update of the account strScrMVal ("BrID|PrdID|AcctID"); "0" with V023 when it has none.</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strAuth As String, ByVal blnDone As Boolean) As String()
            Dim k() As String = (strScrMVal & "||").Split("|"c)
            If DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tEffDtUpd" & Key, "@b", k(0), "@p", k(1), "@a", k(2)) = 0 Then Return FnMsgReply("0", "V023", "", "Record")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>"-1" with the rows, "1" with V023 when there are none.</summary>
        Private Shared Function FnReply(ByVal ds As DataSet) As String()
            Dim r() As String = FnRowsReply(ds, "")
            Return New String() {If(r(0) = "-1", "-1", "1"), r(1)}
        End Function
    End Class
End Namespace
