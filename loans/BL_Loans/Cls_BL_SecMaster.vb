Namespace BL_Loans.Cls_BL_SecMaster
    ''' <summary>The rules of a security: the code is required and a create or change needs the name; anything but a create needs an existing code.</summary>
    Public Class Cls_BL_SecMaster
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"-1" when the screen XML passes, else "0" with the messages in an ERRMSG block.</summary>
        Public Function FnRecValdtn(ByVal strXML As String) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            Call New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Dim strOprtn As String = FnVal(dsEnv.Tables(0).Rows(0), "evOprtnTag")
            Dim reply() As String = FnMstValdtn(FnUnqID(dsEnv), strXML, "LON_tSecMaster", "SecCode", ScrXmlCaption, "SecName")
            If reply(0) = "0" OrElse (reply(0) = "-1" AndAlso strOprtn <> "NC" AndAlso strOprtn <> "GC") Then Return New String() {"0", reply(1)}
            Return New String() {"-1", ""}
        End Function
    End Class
End Namespace
