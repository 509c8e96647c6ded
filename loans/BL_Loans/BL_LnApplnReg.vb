Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>
    ''' The rules of a loan application: branch and product are required; a create or change needs
    ''' the customer; the application must exist for anything but a new one or a create.
    ''' </summary>
    Public Class BL_LnApplnReg
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"-1" when the screen XML passes, else "0" with the message in an ERRMSG block.</summary>
        Public Function FnRecValdtn(ByVal strXML As String) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, "")
            Dim env As DataRow = dsEnv.Tables(0).Rows(0)
            Dim strLang As String = FnVal(env, "evUsrBrwLang"), strOprtn As String = FnVal(env, "evOprtnTag")
            Dim row As DataRow = ds.Tables("LON_tLnApplnReg").Rows(0)
            For Each col As String In {"BrID", "PrdID"}
                If FnVal(row, col) = "" Then Return FnMsgReply("0", "V017", strLang, FnCaption(col))
            Next
            If (strOprtn = "NC" OrElse strOprtn = "GC" OrElse strOprtn = "MC") AndAlso FnVal(row, "CusID") = "" Then Return FnMsgReply("0", "V017", strLang, FnCaption("CusID"))
            If strOprtn <> "N" AndAlso strOprtn <> "NC" AndAlso strOprtn <> "GC" AndAlso DataAccess.FnScalar(FnUnqID(dsEnv), "SELECT 1 FROM LON_tLnApplnReg WHERE BrID = @b AND PrdID = @p AND LANo = @l",
                    "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@l", FnVal(row, "LANo")) Is Nothing Then
                Return FnMsgReply("0", "V023", strLang, FnCaption("LANo"))
            End If
            Return New String() {"-1", ""}
        End Function

        Private Function FnCaption(ByVal strCol As String) As String
            Return clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tLnApplnReg", strCol)
        End Function
    End Class
End Namespace
