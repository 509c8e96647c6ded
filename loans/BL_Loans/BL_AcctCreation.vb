Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>
    ''' The rules of a loan account: the key (branch, product, account) must name a product, and an
    ''' account on file for anything but a new one; a queue entry, draft or history row needs its
    ''' key (HDU_PK_ID). A create or change needs a customer on file, a sanctioned amount above 0
    ''' and a sanction date. Each answer is the screen XML with the broken rule's message.
    ''' </summary>
    Public Class BL_AcctCreation
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private Const AcctKey As String = "BrID = @b AND PrdID = @p AND AcctID = @a"

        ''' <summary>"-1" when the key fields suit the operation (evOprtnTag), else "0"; slot 1 is the screen XML with the message.</summary>
        Public Function FnKeyFieldValdtion(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnCheck(strXML, Function(env, ds, row) FnKeyRule(strUnqID, env, ds, row))
        End Function

        ''' <summary>"-1" when the account of the key is on file (so a new request opens it), else "0" without a message.</summary>
        Public Function FnKeyFieldValdtion1(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnCheck(strXML, Function(env, ds, row) If(FnVal(row, "AcctID") <> "" AndAlso FnAcctExists(strUnqID, row), Nothing, New String() {"0", ""}))
        End Function

        ''' <summary>"-1" when the record passes the rules of its operation, else "0"; slot 1 is the screen XML with the messages.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
            Return FnCheck(strXML,
                Function(env, ds, row)
                    Dim strOprtn As String = New clsWELNONOGEN().FnRtnEntColValue(env, "evOprtnTag")
                    Dim lang As String = New clsWELNONOGEN().FnRtnEntColValue(env, "evUsrBrwLang")
                    If FnVal(row, "PrdID") = "" Then Return FnMsgReply("0", "V017", lang, FnCaption("PrdID"))
                    If strOprtn = "D" OrElse strOprtn = "A" OrElse strOprtn = "R" Then
                        Return If(FnAcctExists(strUnqID, row), Nothing, FnMsgReply("0", "V002", lang, FnCaption("AcctID")))
                    End If
                    If FnVal(row, "CusID") = "" Then Return FnMsgReply("0", "V017", lang, FnCaption("CusID"))
                    If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM CUS_tCusDetl WHERE CusID = @c", "@c", FnVal(row, "CusID")) Is Nothing Then Return FnMsgReply("0", "V002", lang, FnCaption("CusID"))
                    If FnNum(FnVal(row, "SanctionAmt")) <= 0 Then Return FnMsgReply("0", "V017", lang, FnCaption("SanctionAmt"))
                    If FnVal(row, "SanctionDt") = "" Then Return FnMsgReply("0", "V017", lang, FnCaption("SanctionDt"))
                    If strOprtn = "MC" AndAlso Not FnAcctExists(strUnqID, row) Then Return FnMsgReply("0", "V002", lang, FnCaption("AcctID"))
                    Return Nothing
                End Function)
        End Function

        Private Function FnKeyRule(ByVal strUnqID As String, ByVal env() As Collection, ByVal ds As DataSet, ByVal row As DataRow) As String()
            Dim gen As New clsWELNONOGEN
            Dim strOprtn As String = gen.FnRtnEntColValue(env, "evOprtnTag"), lang As String = gen.FnRtnEntColValue(env, "evUsrBrwLang")
            If FnVal(row, "PrdID") = "" Then Return FnMsgReply("0", "V017", lang, FnCaption("PrdID"))
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tPrdMst WHERE PrdID = @p", "@p", FnVal(row, "PrdID")) Is Nothing Then Return FnMsgReply("0", "V002", lang, FnCaption("PrdID"))
            Select Case strOprtn
                Case "N"
                    Return Nothing
                Case "U", "H", "G"
                    Dim ctl As DataTable = ds.Tables("TBLCONTROLDEF")
                    If ctl Is Nothing OrElse ctl.Rows.Count = 0 OrElse FnVal(ctl.Rows(0), "HDU_PK_ID") = "" Then Return FnMsgReply("0", "V017", lang, "HDU_PK_ID")
                    Return Nothing
                Case Else
                    If FnVal(row, "AcctID") = "" Then Return FnMsgReply("0", "V017", lang, FnCaption("AcctID"))
                    Return If(FnAcctExists(strUnqID, row), Nothing, FnMsgReply("0", "V002", lang, FnCaption("AcctID")))
            End Select
        End Function

        ''' <summary>Runs a rule on the request's account row; the rule gives Nothing when it holds, else a reply whose slot 1 is a message block (or "").</summary>
        Private Function FnCheck(ByVal strXML As String, ByVal rule As Func(Of Collection(), DataSet, DataRow, String())) As String()
            Dim objMsg As New clsXMLMessage
            Dim env() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = ""
            objMsg.FuncGetXMLString(strXML, env, ds, strErr, ScrXmlSchema)
            Dim dt As DataTable = ds.Tables("LON_tInstEnt")
            Dim row As DataRow = If(dt Is Nothing OrElse dt.Rows.Count = 0, Nothing, dt.Rows(0))
            Dim broken() As String = rule(env, ds, row)
            If broken Is Nothing Then Return New String() {"-1", objMsg.FuncSetXMLString(env, ds, strErr)}
            If broken(1) <> "" Then
                Dim msg As New XmlDocument
                msg.LoadXml(broken(1))
                For Each m As XmlNode In msg.SelectNodes("//MSG")
                    strErr = objMsg.FuncAppendMessage(strErr, m("CODE").InnerText, m("TYPE").InnerText, m("TEXT").InnerText)
                Next
            End If
            Return New String() {broken(0), objMsg.FuncSetXMLString(env, ds, strErr)}
        End Function

        Private Function FnAcctExists(ByVal strUnqID As String, ByVal row As DataRow) As Boolean
            Return DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tInstEnt WHERE " & AcctKey, "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID")) IsNot Nothing
        End Function

        Private Function FnCaption(ByVal strCol As String) As String
            Return clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tInstEnt", strCol)
        End Function

        Private Shared Function FnNum(ByVal s As String) As Double
            Return WELNONO.DAL_Loans.FnNum(s)
        End Function
    End Class
End Namespace
