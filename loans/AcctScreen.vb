Imports TTDataAccess.FRW.TTDataAccess

''' <summary>
''' What the screens that keep details of a loan account share (mortgage, security value,
''' insurance, guarantors, collaterals): the screen's first table names the account by BrID, PrdID
''' and AcctID; details kept a row per account sit in a table of the screen, with a copy in its
''' history (_H).
''' </summary>
Friend Module AcctScreen
    ''' <summary>
    ''' Checks the account of the screen XML: "0" with message V017 when a key field is empty or
    ''' V023 when the account does not exist; else for a view (V) "1" when the account's row is
    ''' stored in strTable, otherwise "1" when a change of the record waits for approval in the
    ''' menu's queue; "-1" when not.
    ''' </summary>
    Friend Function FnAcctValdtn(ByVal strUnqID As String, ByVal strXML As String, ByVal strCaption As String, ByVal strTable As String) As String()
        Dim reply() As String = BL_Loans.AcctRules.FnChkAcct(strUnqID, strXML, strCaption)
        If reply(0) <> "-1" Then Return reply
        Dim env As DataRow = Nothing, row As DataRow = Nothing
        BL_Loans.AcctRules.FnParse(strXML, env, row)
        If FnVal(env, "evOprtnTag") = "V" Then Return New String() {If(BL_Loans.AcctRules.FnHas(strUnqID, strTable, row), "1", "-1"), ""}
        Return New String() {If(BL_Loans.AcctRules.FnPending(strUnqID, env, row), "1", "-1"), ""}
    End Function

    ''' <summary>
    ''' The account of the screen XML for a new entry: "-1" with the row that strSql (reading @b,
    ''' @p, @a) gives, else "0" with message V023.
    ''' </summary>
    Friend Function FnAcctDetails(ByVal strUnqID As String, ByVal strXML As String, ByVal strSql As String) As String()
        Dim env As DataRow = Nothing, row As DataRow = Nothing
        BL_Loans.AcctRules.FnParse(strXML, env, row)
        Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", strSql, "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID")),
                           FnVal(env, "evUsrBrwLang"))
    End Function

    ''' <summary>"-1" with the DataSet's XML when its first table has rows, else "1" (the screens read "1" as not found).</summary>
    Friend Function FnFoundReply(ByVal ds As DataSet) As String()
        Return DAL_Loans.DAL_AcctEntry.FnFound(ds, False)
    End Function

    ''' <summary>The columns strCols (by default all) of the account's stored row in strTable, as table strName.</summary>
    Friend Function FnAcctRow(ByVal strUnqID As String, ByVal strTable As String, ByVal strName As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                              Optional ByVal strCols As String = "*") As DataSet
        Return DataAccess.FnGetDataSet(strUnqID, strName, "SELECT " & strCols & " FROM " & strTable & " WHERE BrID = @b AND PrdID = @p AND AcctID = @a", "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
    End Function

    ''' <summary>A history row of strTable by its key, without the key.</summary>
    Friend Function FnHistRow(ByVal strUnqID As String, ByVal strTable As String, ByVal strHistID As String) As String()
        Return FnFoundReply(DAL_Loans.DAL_AcctEntry.FnHistDS(strUnqID, strTable, strTable, strHistID, False))
    End Function

    ''' <summary>
    ''' Writes the approved screen XML into strTable: the account from the first table, every other
    ''' column of strTable from the first of the screen's tables that holds it, and the checker and
    ''' time as LstModBy and LstModDt. With intHist 1 a copy goes to the history. "-1" when written.
    ''' </summary>
    Friend Function FnSaveAcct(ByVal strUnqID As String, ByVal strTable As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal intHist As Integer) As String()
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strXML)
        Dim key As DataRow = ds.Tables(0).Rows(0)
        Dim vals As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"LstModBy", strUsrID}, {"LstModDt", strDtTime}}
        For Each t As DataTable In ds.Tables
            For Each c As DataColumn In t.Columns
                If t.Rows.Count > 0 AndAlso Not vals.ContainsKey(c.ColumnName) Then vals(c.ColumnName) = FnVal(t.Rows(0), c.ColumnName)
            Next
        Next
        DAL_Loans.AcctRows.FnInsRow(strUnqID, strTable, key, vals, True)
        If intHist = 1 Then
            DAL_Loans.AcctRows.FnHistCopy(strUnqID, strTable, "BrID = @b AND PrdID = @p AND AcctID = @a", "@b", FnVal(key, "BrID"), "@p", FnVal(key, "PrdID"), "@a", FnVal(key, "AcctID"))
        End If
        Return New String() {"-1", ""}
    End Function

    ''' <summary>The names of an account's branch (BrName), product (PrdDesc) and holder (AccountName), as table strName.</summary>
    Friend Function FnAcctDesc(ByVal strUnqID As String, ByVal strName As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As DataSet
        Return DataAccess.FnGetDataSet(strUnqID, strName, "SELECT (SELECT BrName FROM SAM_tBrMst WHERE BrID = @b) AS BrName, (SELECT PrdDesc FROM LON_tPrdMst WHERE PrdID = @p) AS PrdDesc, " &
            "(SELECT MemLName FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a) AS AccountName", "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
    End Function

    ''' <summary>Deletes the account's row (strScrMVal is BrID|PrdID|AcctID) from strTable: "-1", or "0" when there was none.</summary>
    Friend Function FnDeleteAcct(ByVal strUnqID As String, ByVal strTable As String, ByVal strScrMVal As String) As String()
        Dim n As Integer = DAL_Loans.AcctRows.FnDelKey(strUnqID, strTable, strScrMVal, BL_Loans.AcctRules.AcctKeys)
        Return New String() {If(n > 0, "-1", "0"), ""}
    End Function
End Module
