Namespace BL_Loans
    ''' <summary>The rules of an interest master: the code is required and must be new for a new entry and exist for anything else; a create or change needs the description.</summary>
    Public Class BL_InterestMaster
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"-1" when the screen XML passes, else "0" with the messages in an ERRMSG block.</summary>
        Public Function FnRecValdtn(ByVal strXML As String) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            Call New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Dim strNew As String = If({"N", "NC", "GC"}.Contains(FnVal(dsEnv.Tables(0).Rows(0), "evOprtnTag")), "-1", "1")
            Dim reply() As String = FnMstValdtn(FnUnqID(dsEnv), strXML, "LON_tInterestMst", "CODE", ScrXmlCaption, "DESCR")
            Return If(reply(0) = strNew, New String() {"-1", ""}, New String() {"0", reply(1)})
        End Function
    End Class
End Namespace
