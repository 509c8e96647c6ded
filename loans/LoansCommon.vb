Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

''' <summary>What the loans DAL and BL classes share: reading the XML they are handed and answering with a message.</summary>
Friend Module LoansCommon
    ''' <summary>The first row of a table in an XML, or Nothing.</summary>
    Friend Function FnFirstRow(ByVal strXML As String, ByVal strTable As String) As DataRow
        Return FnFirstRow(New StrManip().FnXMLToDS(strXML).Tables(strTable))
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

    ''' <summary>The first row of a table, or Nothing where there is no table or it has no rows.</summary>
    Friend Function FnFirstRow(ByVal dt As DataTable) As DataRow
        Return If(dt Is Nothing OrElse dt.Rows.Count = 0, Nothing, dt.Rows(0))
    End Function

    ''' <summary>The first row of a table of a screen XML (SCREEN with ENVVAR and DATA), or Nothing; and the user's language.</summary>
    Friend Function FnScreenRow(ByVal strXML As String, ByVal strTable As String, ByRef strLang As String) As DataRow
        Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
        Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
        strLang = FnVal(dsEnv.Tables(0).Rows(0), "evUsrBrwLang")
        Return FnFirstRow(ds.Tables(strTable))
    End Function

    ''' <summary>The column names of a database table, in their order.</summary>
    Friend Function FnColumns(ByVal strUnqID As String, ByVal strTable As String) As List(Of String)
        Dim ds As DataSet = TTDataAccess.FRW.TTDataAccess.DataAccess.FnGetDataSet(strUnqID, "Col", "SELECT name FROM pragma_table_info(@t)", "@t", strTable)
        Return ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToList()
    End Function

    ''' <summary>A date of the screen or the database (dd/MM/yyyy, dd-MM-yyyy, yyyy-MM-dd, with or without a time, or dd-MMM-yyyy); Date.MinValue when it is none.</summary>
    Friend Function FnDateOf(ByVal value As Object) As Date
        Dim d As Date
        Date.TryParseExact(Convert.ToString(value).Trim(), {"dd/MM/yyyy", "d/M/yyyy", "yyyy-MM-dd", "dd-MM-yyyy", "d-M-yyyy", "dd/MM/yyyy HH:mm:ss", "yyyy-MM-dd HH:mm:ss", "dd-MMM-yyyy"},
                           Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d)
        Return d
    End Function

    ''' <summary>A date (as FnDateOf reads it) as yyyy-MM-dd, so that dates compare as text; "" when it is no date.</summary>
    Friend Function FnDateIso(ByVal value As Object) As String
        Dim d As Date = FnDateOf(value)
        Return If(d = Date.MinValue, "", d.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>A date (as FnDateOf reads it) as the screen writes it, dd-MM-yyyy; "" when it is no date.</summary>
    Friend Function FnDateScr(ByVal value As Object) As String
        Dim d As Date = FnDateOf(value)
        Return If(d = Date.MinValue, "", d.ToString("dd-MM-yyyy", Globalization.CultureInfo.InvariantCulture))
    End Function
End Module
