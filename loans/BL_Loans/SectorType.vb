Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>
    ''' The rules of a sector type: the code is required, and must exist for anything but a create;
    ''' a create or change needs the name, and a low-level sector its high level, which must exist.
    ''' </summary>
    Public Class SectorType
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"-1" when the screen XML passes, else "0" with the messages in an ERRMSG block.</summary>
        Public Function FnRecValdtn(ByVal strXML As String) As String()
            Dim objMsg As New clsXMLMessage
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            objMsg.FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Dim env As DataRow = dsEnv.Tables(0).Rows(0)
            Dim strLang As String = FnVal(env, "evUsrBrwLang"), strOprtn As String = FnVal(env, "evOprtnTag")
            ' The unique id for the existence queries comes from the envelope of the screen XML,
            ' not from a parameter.
            Dim strUnqID As String = FnUnqID(dsEnv)
            ' Only the first row of LON_tSectorType is checked.
            Dim row As DataRow = If(ds.Tables("LON_tSectorType") Is Nothing OrElse ds.Tables("LON_tSectorType").Rows.Count = 0, Nothing, ds.Tables("LON_tSectorType").Rows(0))
            ' Only NC and GC count as a create; MC is a change, so its code must already exist.
            Dim creating As Boolean = strOprtn = "NC" OrElse strOprtn = "GC"
            Dim reply() As String = Nothing
            ' The ElseIf chain stops at the first failing check, so only one message comes back.
            ' Example: a modify (MC) with SectorName blank, LowLevel "Y" and HighLevel blank gets
            ' V017 on SectorName alone.
            If FnVal(row, "SectorCode") = "" Then
                reply = FnRequired("SectorCode", strLang)
            ElseIf Not creating AndAlso Not FnExists(strUnqID, FnVal(row, "SectorCode")) Then
                reply = FnMsgReply("0", "V023", strLang, FnCaption("SectorCode"))
            ElseIf (creating OrElse strOprtn = "MC") AndAlso FnVal(row, "SectorName") = "" Then
                reply = FnRequired("SectorName", strLang)
            ElseIf (creating OrElse strOprtn = "MC") AndAlso FnVal(row, "LowLevel") = "Y" AndAlso FnVal(row, "HighLevel") = "" Then
                reply = FnRequired("HighLevel", strLang)
            ElseIf FnVal(row, "HighLevel") <> "" AndAlso Not FnExists(strUnqID, FnVal(row, "HighLevel")) Then
                reply = FnMsgReply("0", "V023", strLang, FnCaption("HighLevel"))
            End If
            ' Stays Nothing only when every check passed, which gives "-1".
            Return If(reply, New String() {"-1", ""})
        End Function

        Private Function FnCaption(ByVal strCol As String) As String
            Return clsXMLMessage.FnReadCaption(ScrXmlCaption, "LON_tSectorType", strCol)
        End Function

        Private Function FnRequired(ByVal strCol As String, ByVal strLang As String) As String()
            Return FnMsgReply("0", "V017", strLang, FnCaption(strCol))
        End Function

        ''' <summary>
        ''' Matches on SectorCode, so for HighLevel it requires the code of an existing sector in
        ''' the same table.
        ''' </summary>
        Private Function FnExists(ByVal strUnqID As String, ByVal strCode As String) As Boolean
            Return DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tSectorType WHERE SectorCode = @c", "@c", strCode) IsNot Nothing
        End Function
    End Class
End Namespace
