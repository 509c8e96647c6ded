Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>
    ''' The rules of a schedule revision: the account (branch, product, account number) is required
    ''' for every operation; a create or change also needs the revision date and its purpose.
    ''' </summary>
    Public Class BL_AcctSchDetl
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"-1" when the screen XML passes, else "0" with the message in an ERRMSG block.</summary>
        Public Function FnRecValdtn(ByVal strXML As String) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Dim env As DataRow = dsEnv.Tables(0).Rows(0)
            Dim strLang As String = FnVal(env, "evUsrBrwLang"), strOprtn As String = FnVal(env, "evOprtnTag")
            Dim row As DataRow = If(ds.Tables("LON_tAcctSchDetl") Is Nothing OrElse ds.Tables("LON_tAcctSchDetl").Rows.Count = 0, Nothing, ds.Tables("LON_tAcctSchDetl").Rows(0))
            Dim cols As New List(Of String) From {"BrID", "PrdID", "AcctID"}
            If {"NC", "GC", "MC"}.Contains(strOprtn) Then cols.AddRange({"RevDate", "PurPose"})
            For Each c As String In cols
                If FnVal(row, c) = "" Then Return FnMsgReply("0", "V017", strLang, clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tAcctSchDetl", c))
            Next
            Return New String() {"-1", ""}
        End Function
    End Class
End Namespace
