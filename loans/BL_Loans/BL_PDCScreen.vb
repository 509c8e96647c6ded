Imports WELNONO.DAL_Loans

Namespace BL_Loans
    ''' <summary>The rules of the post-dated cheque batch screen: the key fields of the batch (TBLCONTROL: branch and cheque dates) are required.</summary>
    Public Class BL_PDCScreen
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>The DAL that keeps the screen's batches.</summary>
        Protected Overridable Function FnBatchDal() As DAL_PDCBatch
            Return New DAL_PDCBatch
        End Function

        ''' <summary>"0" with message V017 when a key field is empty; else "1" when the batch was recorded already, "-1" when not.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim strOprtn As String = "", strLang As String = ""
            Dim rows() As DataRow = FnScreenRows(strXML, "TBLCONTROL", strOprtn, strLang)
            Dim dal As DAL_PDCBatch = FnBatchDal()
            Dim reply() As String = FnRequired(rows, dal.HeaderKeys, ScrXmlCaption, "TBLCONTROL", strLang)
            If reply IsNot Nothing Then Return reply
            Return New String() {If(dal.FnHeaderExists(strUnqID, dal.HeaderKeys.Select(Function(c) FnVal(rows(0), c)).ToArray()), "1", "-1"), ""}
        End Function
    End Class
End Namespace
