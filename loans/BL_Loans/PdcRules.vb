Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>What the post-dated cheque BLs share: reading the screen and requiring its fields.</summary>
    Friend Module PdcRules
        ''' <summary>The rows of a table of the screen XML (none when it lacks the table), and its operation tag and language.</summary>
        Friend Function FnScreenRows(ByVal strXML As String, ByVal strTable As String, ByRef strOprtn As String, ByRef strLang As String) As DataRow()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Dim env As DataRow = dsEnv.Tables(0).Rows(0)
            strOprtn = FnVal(env, "evOprtnTag")
            strLang = FnVal(env, "evUsrBrwLang")
            Dim dt As DataTable = ds.Tables(strTable)
            Return If(dt Is Nothing, New DataRow() {}, dt.Rows.Cast(Of DataRow).ToArray())
        End Function

        ''' <summary>"0" with message V017 naming the caption of the first of cols that a row leaves empty; Nothing when all are given.</summary>
        Friend Function FnRequired(ByVal rows() As DataRow, ByVal cols() As String, ByVal strCaption As String, ByVal strTable As String, ByVal strLang As String) As String()
            If rows.Length = 0 Then Return FnMsgReply("0", "V017", strLang, clsXMLMessage.FnReadCaption(strCaption, strTable, cols(0)))
            For Each row As DataRow In rows
                For Each c As String In cols
                    If FnVal(row, c) = "" Then Return FnMsgReply("0", "V017", strLang, clsXMLMessage.FnReadCaption(strCaption, strTable, c))
                Next
            Next
            Return Nothing
        End Function
    End Module
End Namespace
