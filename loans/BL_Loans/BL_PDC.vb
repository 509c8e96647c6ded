Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_Loans
    ''' <summary>
    ''' The rules of the post-dated cheque screen: the loan account (BrID, PrdID, AcctID) is
    ''' required, and a create or change needs each cheque's number, date and amount.
    ''' </summary>
    Public Class BL_PDC
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' "0" with the messages when a required field is empty; else "1" when the account has
        ''' cheques already, "-1" when it has none.
        ''' </summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim strOprtn As String = "", strLang As String = ""
            Dim rows() As DataRow = FnScreenRows(strXML, "SAM_tPDC", strOprtn, strLang)
            Dim cols As New List(Of String) From {"BrID", "PrdID", "AcctID"}
            If {"NC", "GC", "MC"}.Contains(strOprtn) Then cols.AddRange({"ChequeNo", "ChequeDt", "ChequeAmt"})
            Dim reply() As String = FnRequired(rows, cols.ToArray(), ScrXmlCaption, "SAM_tPDC", strLang)
            If reply IsNot Nothing Then Return reply
            Dim n As String = DataAccess.FnScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tPDC WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                "@b", FnVal(rows(0), "BrID"), "@p", FnVal(rows(0), "PrdID"), "@a", FnVal(rows(0), "AcctID"))
            Return New String() {If(n = "0", "-1", "1"), ""}
        End Function
    End Class
End Namespace
