Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>The rules of a limit cancellation: the account must exist, and a cancellation may not cancel more than the sanction not yet drawn.</summary>
    Public Class BL_LON_CancelLmt
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' "1" when the account of the screen XML has a stored cancellation, "-1" when it has none;
        ''' "0" with V017 when a key field is blank, V023 when there is no such account, V404 when
        ''' LnCancelAmt of a limit cancellation is above the undrawn sanction.
        ''' </summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim r() As String = BL_ChgAccStatus.FnAcctValdtn(strUnqID, strXML, "SAM_tERT", ScrXmlCaption)
            If r(0) <> "1" Then Return New String() {"0", r(1)}
            Dim strLang As String = ""
            Dim row As DataRow = FnScreenRow(strXML, "SAM_tERT", strLang)
            Dim prms() As Object = {"@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID")}
            If FnVal(row, "LnCancelAmt") <> "" AndAlso FnVal(row, "Purpose") <> "Part Payment" AndAlso Val(FnVal(row, "LnCancelAmt")) >
                    Val(DataAccess.FnScalar(strUnqID, "SELECT CAST(COALESCE(SanctionAmt, 0) AS REAL) - CAST(COALESCE(LnAmt, 0) AS REAL) FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a", prms)) Then
                Return FnMsgReply("0", "V404", strLang, clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tERT", "LnCancelAmt") & "|" &
                    clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tERT", "SancAmt"))
            End If
            Return New String() {If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tLmtCancel WHERE BrID = @b AND PrdID = @p AND AcctID = @a", prms) Is Nothing, "-1", "1"), ""}
        End Function
    End Class
End Namespace
