Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>The rules of a change of account status: the account's branch, product and number are required, and the account must exist.</summary>
    Public Class BL_ChgAccStatus
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"1" when the screen XML passes; "-1" with V017 when a key field is blank; "0" with V023 when the account does not exist.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String, ByVal strUsrRole As String) As String()
            Return FnAcctValdtn(strUnqID, strXML, "LON_tInstEnt", ScrXmlCaption)
        End Function

        ''' <summary>The checks of FnRecValdtn on the BrID, PrdID and AcctID of a table of the screen XML, the account looked up in LON_tInstEnt.</summary>
        Friend Shared Function FnAcctValdtn(ByVal strUnqID As String, ByVal strXML As String, ByVal strTable As String, ByVal strCaptionFile As String) As String()
            Dim strLang As String = ""
            Dim row As DataRow = FnScreenRow(strXML, strTable, strLang)
            For Each col As String In {"BrID", "PrdID", "AcctID"}
                If FnVal(row, col) = "" Then Return FnMsgReply("-1", "V017", strLang, clsXMLMessage.FnReadCaption(strCaptionFile, strTable, col))
            Next
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                    "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID")) Is Nothing Then
                Return FnMsgReply("0", "V023", strLang, clsXMLMessage.FnReadCaption(strCaptionFile, strTable, "AcctID"))
            End If
            Return New String() {"1", ""}
        End Function
    End Class
End Namespace
