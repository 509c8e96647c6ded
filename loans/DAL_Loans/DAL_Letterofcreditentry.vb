Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>The entries on a letter of credit (LON_tLCCreation): its status, the transaction it rests on (TxnID) and remarks.</summary>
    Public Class DAL_Letterofcreditentry
        Public Property ScrXmlSchema As String

        Private Const Key As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a"
        Private Shared ReadOnly Stamps() As String = {"Approve", "Reject", "SendToEdit", "ApprvdBy", "ApprvdDt", "LstModBy", "LstModDt"}

        ''' <summary>The letter's type and its last entry (Status, TxnID, Remarks); "0" when there is no such letter.</summary>
        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tLCCreation", "SELECT TypeOfLC, Status, TxnID, Remarks FROM LON_tLCCreation" & Key,
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>
        ''' Writes the entry of strXML (Status, TxnID, Remarks) and the approval stamps it carries to
        ''' the letter named by the key given, or by the XML's row where no key is given; "0" with
        ''' message V023 when there is no such letter.
        ''' </summary>
        Public Function FuncUpdLCDet(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strXML As String) As String()
            Dim row As DataRow = New StrManip().FnXMLToDS(strXML).Tables("LON_tLCCreation").Rows(0)
            Dim prms As New List(Of Object) From {"@b", If(strBrID, FnVal(row, "BrID")), "@p", If(strPrdID, FnVal(row, "PrdID")), "@a", If(strAcctID, FnVal(row, "AcctID")),
                "@Status", FnVal(row, "Status"), "@TxnID", FnVal(row, "TxnID"), "@Remarks", FnVal(row, "Remarks")}
            For Each c As String In Stamps
                prms.AddRange({"@" & c, If(row.Table.Columns.Contains(c), FnVal(row, c), Nothing)})
            Next
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "UPDATE LON_tLCCreation SET Status = @Status, TxnID = @TxnID, Remarks = @Remarks, " &
                String.Join(", ", Stamps.Select(Function(c) c & " = COALESCE(@" & c & ", " & c & ")")) & Key, prms.ToArray())
            If n = 0 Then Return FnMsgReply("0", "V023", "", "Record")
            Return New String() {"-1", ""}
        End Function
    End Class
End Namespace
