Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>
    ''' The rules of an account's payouts: the account (SAM_tAcctPayOuts' BrID, PrdID, AcctID) must be
    ''' given and exist, and a payout type, where given, must exist (SAM_tPayOutType).
    ''' </summary>
    Public Class BL_AcctPayOuts
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"-1" with the screen XML when it passes, else "1" with the messages (V017, V023).</summary>
        Public Function FnRecValdtn(ByVal strXML As String) As String()
            Dim reply() As String = FnChkAcct("", strXML, ScrXmlCaption)
            If reply(0) <> "-1" Then Return New String() {"1", reply(1)}
            Dim env As DataRow = Nothing, row As DataRow = Nothing
            FnParse(strXML, env, row)
            If FnVal(row, "PayOutType") <> "" AndAlso DataAccess.FnScalar("", "SELECT 1 FROM SAM_tPayOutType WHERE PayOutType = @t", "@t", FnVal(row, "PayOutType")) Is Nothing Then
                Return FnMsgReply("1", "V023", FnVal(env, "evUsrBrwLang"), clsXMLMessage.FnReadCaption(ScrXmlCaption, row.Table.TableName, "PayOutType"))
            End If
            Return New String() {"-1", strXML}
        End Function

        ''' <summary>The check of a payout row before it joins the grid: as FnRecValdtn.</summary>
        Public Function FnRecValdn(ByVal strXML As String) As String()
            Return FnRecValdtn(strXML)
        End Function
    End Class
End Namespace
