Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_Loans
    ''' <summary>The rules of an effective date update: the account must exist and hold a deposit as security.</summary>
    Public Class BL_Effectivedate_UPD
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"1" when the account of the screen XML has a stored update, "-1" when it has none; "0" with V017 when a key field is blank, V023 when there is no such account.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim r() As String = BL_ChgAccStatus.FnAcctValdtn(strUnqID, strXML, "SAM_tERT", ScrXmlCaption)
            If r(0) <> "1" Then Return New String() {"0", r(1)}
            Dim row As DataRow = FnScreenRow(strXML, "SAM_tERT", "")
            Return New String() {If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tEffDtUpd WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID")) Is Nothing, "-1", "1"), ""}
        End Function

        ''' <summary>
        ''' "-1" with the terms of the deposit the account holds as security (depeffdt, DepAmt, PerdMnth,
        ''' matdt, ROI, INTFreq, MatAmt, and matamtchk "Y" where the maturity amount is known); "0"
        ''' with the message of FnRecValdtn, or V023 when the account holds no deposit.
        ''' </summary>
        Public Function FnRecValdtn1(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim r() As String = BL_ChgAccStatus.FnAcctValdtn(strUnqID, strXML, "SAM_tERT", ScrXmlCaption)
            If r(0) <> "1" Then Return New String() {"0", r(1)}
            Dim strLang As String = ""
            Dim row As DataRow = FnScreenRow(strXML, "SAM_tERT", strLang)
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tSecDetl", "SELECT DepEffDt AS depeffdt, DepAmt, PerdMnth, MatDt AS matdt, ROI, IntFreq AS INTFreq, MatAmt, " &
                "CASE WHEN CAST(COALESCE(MatAmt, 0) AS REAL) > 0 THEN 'Y' ELSE 'N' END AS matamtchk FROM LON_tSecDetl WHERE BrID = @b AND PrdID = @p AND AcctID = @a ORDER BY SecID LIMIT 1",
                "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID")), strLang)
        End Function
    End Class
End Namespace
