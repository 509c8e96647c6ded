Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

''' <summary>What the loans DAL and BL classes share: reading the XML they are handed and answering with a message.</summary>
Friend Module LoansCommon
    ''' <summary>The first row of a table in an XML, or Nothing.</summary>
    Friend Function FnFirstRow(ByVal strXML As String, ByVal strTable As String) As DataRow
        Dim ds As DataSet = New StrManip().FnXMLToDS(strXML)
        Dim dt As DataTable = ds.Tables(strTable)
        Return If(dt Is Nothing OrElse dt.Rows.Count = 0, Nothing, dt.Rows(0))
    End Function

    ''' <summary>A value of a row as text: "" where the row lacks the column or holds null.</summary>
    Friend Function FnVal(ByVal row As DataRow, ByVal strCol As String) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains(strCol) OrElse row.IsNull(strCol) Then Return ""
        Return CStr(row(strCol))
    End Function

    ''' <summary>A reply with code strRet and an ERRMSG block holding the message strCode (a PROCESS message for a P code, else VALIDATION), its parameters filled.</summary>
    Friend Function FnMsgReply(ByVal strRet As String, ByVal strCode As String, ByVal strLang As String, ByVal strParam As String) As String()
        Dim text As String = clsXMLMessage.FnAssgnMsgParam(strParam, New StrManip().FNReadResource(strCode, strLang, "MSG"))
        Return New String() {strRet, New clsXMLMessage().FuncAppendMessage("<ERRMSG></ERRMSG>", strCode, If(strCode.StartsWith("P"), "PROCESS", "VALIDATION"), text)}
    End Function

    ''' <summary>A reply with "-1" and the DataSet's XML when it has rows, else "0" with message V023 on "Record".</summary>
    Friend Function FnRowsReply(ByVal ds As DataSet, ByVal strLang As String) As String()
        If ds.Tables(0).Rows.Count = 0 Then Return FnMsgReply("0", "V023", strLang, "Record")
        Return New String() {"-1", New StrManip().FnDSToXML(ds)}
    End Function

    ''' <summary>The key that the OM classes give a request's connection: user, menu, then the time without spaces.</summary>
    Friend Function FnUnqID(ByVal dsEnv As DataSet) As String
        Dim env As DataRow = dsEnv.Tables(0).Rows(0)
        Return FnVal(env, "evUsrId") & FnVal(env, "evMnuId") & Replace(FnVal(env, "evDateTime"), " ", "")
    End Function
End Module
