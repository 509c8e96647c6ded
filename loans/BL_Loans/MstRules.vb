Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>The record check of a master screen: its key is required, and a create or modify needs the required columns.</summary>
    Friend Module MstRules
        ''' <summary>
        ''' "0" with V017 when the key or, on a create or modify, a required column is blank; else
        ''' "1" with V002 when the key exists in the table and "-1" with V023 when it does not.
        ''' </summary>
        Friend Function FnMstValdtn(ByVal strUnqID As String, ByVal strXML As String, ByVal strTbl As String, ByVal strKey As String, ByVal strCaptionFile As String,
                                    ByVal ParamArray strRequired() As String) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Dim env As DataRow = dsEnv.Tables(0).Rows(0)
            Dim strLang As String = FnVal(env, "evUsrBrwLang"), strOprtn As String = FnVal(env, "evOprtnTag")
            Dim row As DataRow = If(ds.Tables(strTbl) Is Nothing OrElse ds.Tables(strTbl).Rows.Count = 0, Nothing, ds.Tables(strTbl).Rows(0))
            Dim strBlank As String = If(FnVal(row, strKey) = "", strKey, "")
            If strBlank = "" AndAlso {"NC", "GC", "MC"}.Contains(strOprtn) Then strBlank = If(strRequired.FirstOrDefault(Function(c) FnVal(row, c) = ""), "")
            Dim Caption = Function(c As String) clsXMLMessage.FnReadCaption(strCaptionFile, strTbl, c)
            If strBlank <> "" Then Return FnMsgReply("0", "V017", strLang, Caption(strBlank))
            If DataAccess.FnScalar(strUnqID, $"SELECT 1 FROM {strTbl} WHERE {strKey} = @k", "@k", FnVal(row, strKey)) IsNot Nothing Then Return FnMsgReply("1", "V002", strLang, Caption(strKey))
            Return FnMsgReply("-1", "V023", strLang, Caption(strKey))
        End Function
    End Module
End Namespace
