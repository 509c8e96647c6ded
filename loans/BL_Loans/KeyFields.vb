Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>The key-field check that the BL classes of the letter of credit and risk screens share.</summary>
    Friend Module KeyFields
        ''' <summary>
        ''' The screen XML back with "-1" when the row of strTable holds every column of strCols;
        ''' else "0" with the screen XML holding message V017 on the first that is missing.
        ''' </summary>
        Friend Function FnRequiredKeys(ByVal strXML As String, ByVal strSchema As String, ByVal strCaption As String, ByVal strTable As String, ByVal ParamArray strCols() As String) As String()
            Dim objMsg As New clsXMLMessage
            Dim env() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = ""
            objMsg.FuncGetXMLString(strXML, env, ds, strErr, strSchema)
            Dim row As DataRow = ds.Tables(strTable).Rows(0)
            For Each col As String In strCols
                If FnVal(row, col) <> "" Then Continue For
                Dim text As String = New StrManip().FNReadResource("V017", New WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(env, "evUsrBrwLang"), "MSG")
                strErr = objMsg.FuncAppendMessage(strErr, "V017", "VALIDATION", text, clsXMLMessage.FnReadCaption(strCaption, strTable, col))
                Return New String() {"0", objMsg.FuncSetXMLString(env, ds, strErr)}
            Next
            Return New String() {"-1", objMsg.FuncSetXMLString(env, ds, strErr)}
        End Function
    End Module
End Namespace
