Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>
    ''' The rules of a loan account's suit entry: the branch, product and account are required and
    ''' the account must exist (LON_tInstEnt).
    ''' </summary>
    Public Class BL_LoanSuite
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' "0" with the messages when the account is not given or does not exist. Else, for a view
        ''' (V), "1" when the account has a suit entry and "-1" when it has none; for the other
        ''' operations "-1".
        ''' </summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim reply() As String = FnRecValdtn1(strUnqID, strXML)
            If reply(0) <> "-1" OrElse FnVal(FnEnv(strXML), "evOprtnTag") <> "V" Then Return reply
            Dim row As DataRow = FnAcct(strXML)
            Dim found As Boolean = DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tSuitDetl WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID")) IsNot Nothing
            Return New String() {If(found, "1", "-1"), ""}
        End Function

        ''' <summary>"-1" when the branch, product and account are given and the account exists, else "0" with message V017 or V023.</summary>
        Public Function FnRecValdtn1(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnChkAcct(strUnqID, strXML, ScrXmlCaption)
        End Function

        ''' <summary>The environment row of a screen XML.</summary>
        Friend Shared Function FnEnv(ByVal strXML As String) As DataRow
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, "")
            Return dsEnv.Tables(0).Rows(0)
        End Function

        ''' <summary>The first row of the screen's first table, which holds the account.</summary>
        Friend Shared Function FnAcct(ByVal strXML As String) As DataRow
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, "")
            Return If(ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0, Nothing, ds.Tables(0).Rows(0))
        End Function

        ''' <summary>"-1" when the screen's account (BrID, PrdID, AcctID of its first table) is given and exists in LON_tInstEnt, else "0" with message V017 or V023.</summary>
        Friend Shared Function FnChkAcct(ByVal strUnqID As String, ByVal strXML As String, ByVal strCaptionFile As String) As String()
            Dim row As DataRow = FnAcct(strXML)
            Dim strLang As String = FnVal(FnEnv(strXML), "evUsrBrwLang")
            For Each col As String In {"BrID", "PrdID", "AcctID"}
                If FnVal(row, col) = "" Then Return FnMsgReply("0", "V017", strLang, clsXMLMessage.FnReadCaption(strCaptionFile, row.Table.TableName, col))
            Next
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID")) Is Nothing Then
                Return FnMsgReply("0", "V023", strLang, clsXMLMessage.FnReadCaption(strCaptionFile, row.Table.TableName, "AcctID"))
            End If
            Return New String() {"-1", ""}
        End Function
    End Class
End Namespace
