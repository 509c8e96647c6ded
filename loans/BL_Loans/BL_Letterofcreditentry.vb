Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>The rule of an entry on a letter of credit: the letter must exist and be approved.</summary>
    Public Class BL_Letterofcreditentry
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"-1" when the screen's letter exists and is approved, else "0" with message V023 on the letter's caption.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, "")
            Dim row As DataRow = ds.Tables("LON_tLCCreation").Rows(0)
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tLCCreation WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND Approve = 'Y'",
                    "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID")) IsNot Nothing Then Return New String() {"-1", ""}
            Return FnMsgReply("0", "V023", FnVal(dsEnv.Tables(0).Rows(0), "evUsrBrwLang"), clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tLCCreation", "AcctID"))
        End Function
    End Class
End Namespace
