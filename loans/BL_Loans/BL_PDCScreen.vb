Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_Loans
    ''' <summary>The rules of the post-dated cheque batch screen: the branch and the cheque dates of the batch (TBLCONTROL) are required.</summary>
    Public Class BL_PDCScreen
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"0" with message V017 when a field is empty; else "1" when the batch was recorded already, "-1" when not.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim strOprtn As String = "", strLang As String = ""
            Dim rows() As DataRow = FnScreenRows(strXML, "TBLCONTROL", strOprtn, strLang)
            Dim reply() As String = FnRequired(rows, {"BrID", "FromChqDt", "ToChqDt"}, ScrXmlCaption, "TBLCONTROL", strLang)
            If reply IsNot Nothing Then Return reply
            Dim found As String = DataAccess.FnScalar(strUnqID, "SELECT 1 FROM SAM_tPDCBatch WHERE BrID = @b AND FromChqDt = @f AND ToChqDt = @t",
                "@b", FnVal(rows(0), "BrID"), "@f", FnVal(rows(0), "FromChqDt"), "@t", FnVal(rows(0), "ToChqDt"))
            Return New String() {If(found Is Nothing, "-1", "1"), ""}
        End Function
    End Class
End Namespace
