Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_Loans
    ''' <summary>
    ''' The defaulters list: a customer on it (LON_tDefaultersList, with Remarks and the approval
    ''' flags) and the defaults recorded against him (LON_tDefaultersDetl, a row per SlNo, the
    ''' screen's grid GDefaulterLst_GrdXml whose GrdRecStatus says "I" insert, "D" delete, other
    ''' keep or change). An approved write keeps a copy of both in the history tables (_H).
    ''' </summary>
    Public Class DAL_DefaultersLst
        Public Property ScrXmlSchema As String

        Private Const Grid As String = "SELECT SlNo, AcctID, DefaultDt, DefaultAmt, 'U' AS GrdRecStatus FROM {0} WHERE {1} ORDER BY CAST(SlNo AS INTEGER)"

        ''' <summary>"-1" with the customer's name (CUS_tCusMst.AccountName); "0" with V023 when there is no such customer.</summary>
        Public Function FnFetchCusDetl(ByVal strUnqID As String, ByVal strCusID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "CUS_tCusMst", "SELECT CusID, AccountName FROM CUS_tCusMst WHERE CusID = @c", "@c", strCusID), "")
        End Function

        ''' <summary>"1" with the customer's defaults (table Table) and his Remarks and AccountName (table Table1); "0" with V023 when he is not on the list.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strCusID As String) As String()
            Return FnListReply(DataAccess.FnGetDataSet(strUnqID, "Table", String.Format(Grid, "LON_tDefaultersDetl", "CusID = @c"), "@c", strCusID),
                DataAccess.FnGetDataSet(strUnqID, "Table1", "SELECT l.Remarks, c.AccountName FROM LON_tDefaultersList l LEFT JOIN CUS_tCusMst c ON c.CusID = l.CusID WHERE l.CusID = @c", "@c", strCusID))
        End Function

        ''' <summary>"1" with a copy from the history by its key: the defaults (table LON_tDefaultersList, left out when there were none) and the Remarks and AccountName (table CUS_tCusMst).</summary>
        Public Function FnFetchHis(ByVal strUnqID As String, ByVal strCusID As String, ByVal strHistID As String) As String()
            Dim rows As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tDefaultersList", String.Format(Grid, "LON_tDefaultersDetl_H", "HistID = @h AND CusID = @c"), "@h", strHistID, "@c", strCusID)
            Return FnListReply(rows, DataAccess.FnGetDataSet(strUnqID, "CUS_tCusMst", "SELECT h.Remarks, c.AccountName FROM LON_tDefaultersList_H h LEFT JOIN CUS_tCusMst c ON c.CusID = h.CusID " &
                "WHERE h.HistID = @h AND h.CusID = @c", "@h", strHistID, "@c", strCusID))
        End Function

        ''' <summary>"1" with SendToEdit, LstModBy and LstModDt of the customer's entry; "0" when he is not on the list.</summary>
        Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strCusID As String) As String()
            Dim r() As String = FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tDefaultersList", "SELECT SendToEdit, LstModBy, LstModDt FROM LON_tDefaultersList WHERE CusID = @c", "@c", strCusID), "")
            Return New String() {If(r(0) = "-1", "1", r(0)), r(1)}
        End Function

        ''' <summary>
        ''' Puts the customer of strXML on the list (or changes his entry) with its Remarks and writes
        ''' the grid's rows. intApp 1 writes it approved and keeps a copy in the history; 0 leaves it
        ''' waiting for approval (SendToEdit strEditAllow), and an approved entry as it is (the
        ''' approval writes the change). "-1" with the message of the save.
        ''' </summary>
        Public Function FnInsDefaultLst(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strLstModBy As String,
                                        ByVal strEditAllow As String, ByVal intApp As Integer, ByVal AllowOverride As Object, ByVal strMode As String, ByVal strLang As String) As String()
            Dim ds As DataSet = FnTables(strXML)
            Dim row As DataRow = FnFirstRow(ds.Tables("LON_tDefaultersList"))
            Dim cusID As String = FnVal(row, "CusID")
            Dim prms() As Object = {"@c", cusID, "@r", FnVal(row, "Remarks"), "@a", If(intApp = 1, "Y", "N"), "@s", If(intApp = 1, "N", strEditAllow), "@u", strUsrID, "@t", strDtTime}
            Dim blnWait As Boolean = intApp = 0 AndAlso FnDefaltAppChk(strUnqID, cusID) = "0"
            If DataAccess.FnExecute(strUnqID, "UPDATE LON_tDefaultersList SET " & If(blnWait, "", "Remarks = @r, Approved = CASE WHEN Approved = 'Y' THEN 'Y' ELSE @a END, ") &
                    "SendToEdit = @s, LstModBy = @u, LstModDt = @t WHERE CusID = @c", prms) = 0 Then
                DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tDefaultersList (CusID, Remarks, Approved, SendToEdit, LstModBy, LstModDt) VALUES (@c, @r, @a, @s, @u, @t)", prms)
            ElseIf blnWait Then
                Return FnMsgReply("-1", If(strMode = "MC", "P001", "P006"), strLang, "")
            End If
            FnWriteGrid(strUnqID, cusID, ds)
            If intApp = 1 Then FnHist(strUnqID, cusID)
            Return FnMsgReply("-1", If(strMode = "MC", "P001", If(intApp = 1, "P020", "P006")), strLang, "")
        End Function

        ''' <summary>
        ''' Writes the customer's entry of strXML: strEditAllow "N" (approved) writes its Remarks and
        ''' approves it, with the grid's rows when the entry was approved before (a change), "R"
        ''' (rejected) only marks it; intApp 1 keeps a copy in the history. "0" with V023 when he is
        ''' not on the list.
        ''' </summary>
        Public Function FnUpdDefaultLst(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Object,
                                        ByVal strEditAllow As String, ByVal intApp As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Dim ds As DataSet = FnTables(strXML)
            Dim row As DataRow = FnFirstRow(ds.Tables("LON_tDefaultersList"))
            If strEditAllow = "N" AndAlso FnDefaltAppChk(strUnqID, FnVal(row, "CusID")) = "0" Then FnWriteGrid(strUnqID, FnVal(row, "CusID"), ds)
            Dim sets As String = If(strEditAllow = "N", "Remarks = @r, Approved = 'Y', ", "")
            If DataAccess.FnExecute(strUnqID, "UPDATE LON_tDefaultersList SET " & sets & "SendToEdit = @s, LstModBy = @u, LstModDt = @t WHERE CusID = @c",
                    "@c", FnVal(row, "CusID"), "@r", FnVal(row, "Remarks"), "@s", strEditAllow, "@u", strUsrID, "@t", strDtTime) = 0 Then Return FnMsgReply("0", "V023", strLang, "Customer")
            If intApp = 1 Then FnHist(strUnqID, FnVal(row, "CusID"))
            Return New String() {"-1", ""}
        End Function

        ''' <summary>"-1" when the customer's entry was never approved (so its maker may remove it), else "0".</summary>
        Public Function FnDefaltAppChk(ByVal strUnqID As String, ByVal strCusID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tDefaultersList WHERE CusID = @c AND Approved = 'N'", "@c", strCusID) Is Nothing, "0", "-1")
        End Function

        ''' <summary>"-1" when no change of the customer's entry waits for approval, else "0".</summary>
        Public Function FnDefseditChk(ByVal strUnqID As String, ByVal strCusID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tDefaultersList WHERE CusID = @c AND SendToEdit = 'Y'", "@c", strCusID) Is Nothing, "-1", "0")
        End Function

        ''' <summary>Takes the customer off the list with his defaults; "0" with V023 when he is not on it.</summary>
        Public Function FnDelDefaultLst(ByVal strUnqID As String, ByVal strCusID As String, ByVal strLang As String) As String()
            DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tDefaultersDetl WHERE CusID = @c", "@c", strCusID)
            If DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tDefaultersList WHERE CusID = @c", "@c", strCusID) = 0 Then Return FnMsgReply("0", "V023", strLang, "Customer")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Writes each default of the grid GDefaulterLst_GrdXml of the TBLCONTROL row of ds.</summary>
        Private Sub FnWriteGrid(ByVal strUnqID As String, ByVal strCusID As String, ByVal ds As DataSet)
            For Each dt As DataTable In New StrManip().FnXMLToDS(FnVal(FnFirstRow(ds.Tables("TBLCONTROL")), "GDefaulterLst_GrdXml")).Tables
                For Each g As DataRow In dt.Rows
                    FnWriteDefault(strUnqID, strCusID, g)
                Next
            Next
        End Sub

        ''' <summary>Inserts ("I" or no SlNo, numbered after the customer's last), removes ("D") or changes a default of the grid.</summary>
        Private Sub FnWriteDefault(ByVal strUnqID As String, ByVal strCusID As String, ByVal g As DataRow)
            Dim prms() As Object = {"@c", strCusID, "@n", FnVal(g, "SlNo"), "@a", FnVal(g, "AcctID"), "@d", FnVal(g, "DefaultDt"), "@m", FnVal(g, "DefaultAmt")}
            Select Case If(FnVal(g, "SlNo") = "", "I", FnVal(g, "GrdRecStatus"))
                Case "D"
                    DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tDefaultersDetl WHERE CusID = @c AND SlNo = @n", prms)
                Case "I"
                    DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tDefaultersDetl (CusID, SlNo, AcctID, DefaultDt, DefaultAmt) SELECT @c, COALESCE(MAX(CAST(SlNo AS INTEGER)), 0) + 1, @a, @d, @m " &
                        "FROM LON_tDefaultersDetl WHERE CusID = @c", prms)
                Case Else
                    DataAccess.FnExecute(strUnqID, "UPDATE LON_tDefaultersDetl SET AcctID = @a, DefaultDt = @d, DefaultAmt = @m WHERE CusID = @c AND SlNo = @n", prms)
            End Select
        End Sub

        Private Sub FnHist(ByVal strUnqID As String, ByVal strCusID As String)
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tDefaultersList_H (CusID, Remarks, Approved, SendToEdit, LstModBy, LstModDt) " &
                "SELECT CusID, Remarks, Approved, SendToEdit, LstModBy, LstModDt FROM LON_tDefaultersList WHERE CusID = @c", "@c", strCusID)
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tDefaultersDetl_H (HistID, CusID, SlNo, AcctID, DefaultDt, DefaultAmt) SELECT (SELECT MAX(HistID) FROM LON_tDefaultersList_H WHERE CusID = @c), CusID, SlNo, AcctID, DefaultDt, DefaultAmt " &
                "FROM LON_tDefaultersDetl WHERE CusID = @c", "@c", strCusID)
        End Sub

        ''' <summary>The tables of a screen XML (SCREEN with ENVVAR and DATA) or of a DataSet's XML.</summary>
        Private Shared Function FnTables(ByVal strXML As String) As DataSet
            Dim ds As DataSet = New StrManip().FnXMLToDS(strXML)
            If ds.DataSetName = "SCREEN" Then Call New clsXMLMessage().FuncGetXMLString(strXML, New DataSet, ds, "")
            Return ds
        End Function

        ''' <summary>"1" with the defaults and the entry's table in one XML; "0" with V023 when the entry's table is empty.</summary>
        Private Function FnListReply(ByVal rows As DataSet, ByVal entry As DataSet) As String()
            If entry.Tables(0).Rows.Count = 0 Then Return FnMsgReply("0", "V023", "", "Customer")
            rows.Tables.Add(entry.Tables(0).Copy())
            Return New String() {"1", New StrManip().FnDSToXML(rows)}
        End Function
    End Class
End Namespace
