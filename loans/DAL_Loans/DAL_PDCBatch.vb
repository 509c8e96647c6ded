Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>
    ''' A batch of post-dated cheques presented for collection: the open approved cheques of a
    ''' branch falling due between two dates (SAM_tPDC). The screen's TBLCONTROL holds the batch
    ''' (BrID, FromChqDt, ToChqDt, ProcessDt, Type) and its grid DataGrid1 (ITEMDET rows, those
    ''' with Chequesubmission "Yes" being presented); BRS_tBillsReceivDet holds the collection
    ''' account (BRSPrdId, BRSAcctId) and the totals. The batch itself is kept in SAM_tPDCBatch.
    ''' </summary>
    Public Class DAL_PDCBatch
        Public Property ScrXmlSchema As String

        Private Const ChqIn As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND ChequeNo = @c"

        ''' <summary>
        ''' The open approved cheques of branch strBrID dated from strFromChqDt to strToChqDt
        ''' (dd/mm/yyyy) of cheque type strType (any type when empty), as table Table, with
        ''' their total Amount as table Table1; "0" when there are none.
        ''' </summary>
        Public Function FnGetBatch(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFromChqDt As String, ByVal strToChqDt As String, ByVal strType As String) As String()
            Return FnBatchReply(strUnqID, "BrID = @b", strFromChqDt, strToChqDt, strType, "@b", strBrID)
        End Function

        ''' <summary>The batch's cheques (of the branches strWhere picks, with its parameters prms) as tables Table and Table1; "0" when none.</summary>
        Protected Function FnBatchReply(ByVal strUnqID As String, ByVal strWhere As String, ByVal strFromChqDt As String, ByVal strToChqDt As String, ByVal strType As String, ByVal ParamArray prms() As Object) As String()
            Dim where As String = " FROM SAM_tPDC WHERE " & strWhere & " AND Status = 'O' AND Approved = 'Y' AND COALESCE(SendToEdit, 'N') <> 'Y' " &
                "AND " & FnIsoDt("ChequeDt") & " BETWEEN " & FnIsoDt("@f") & " AND " & FnIsoDt("@t") & " AND (@ty = '' OR ChqType = @ty)"
            Dim all() As Object = New Object() {"@f", strFromChqDt, "@t", strToChqDt, "@ty", If(strType, "")}.Concat(prms).ToArray()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT '' AS BRDID, BrID AS BRID_BRS_tInstrAcctLink, BrID, PrdID, AcctID, ChequeNo, ChequeDt, ChequeAmt, BankName, " &
                "'Yes' AS Chequesubmission" & where & " ORDER BY " & FnIsoDt("ChequeDt") & ", AcctID, ChequeNo", all)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            ds.Tables.Add(DataAccess.FnGetDataSet(strUnqID, "Table1", "SELECT SUM(ChequeAmt) AS Amount" & where, all).Tables(0).Copy())
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>The cheques of a loan account; "1" when it has none.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnPdcRows(strUnqID, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>A history copy of a cheque by its key; "1" when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnPdcHistRow(strUnqID, strHistID)
        End Function

        ''' <summary>
        ''' The bills that a batch posted for collection (branch, last cheque date, collection
        ''' account) as table Table, with their total Amount as table Table1; "0" when none.
        ''' </summary>
        Public Function FnBRS_sSelBillsView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strToChqDt As String, ByVal strBRSPrdID As String, ByVal strBRSAcctID As String) As String()
            Const Where As String = " FROM BRS_tBillsReceivDet WHERE BrID = @b AND ToChqDt = @t AND BRSPrdId = @p AND BRSAcctId = @a"
            Dim prms() As Object = {"@b", strBrID, "@t", strToChqDt, "@p", strBRSPrdID, "@a", strBRSAcctID}
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT BRDID, BrID, PrdID, AcctID, ChequeNo, ChequeDt, ChequeAmt, BankName, ProcessDt" & Where & " ORDER BY BRDID", prms)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            ds.Tables.Add(DataAccess.FnGetDataSet(strUnqID, "Table1", "SELECT SUM(ChequeAmt) AS Amount" & Where, prms).Tables(0).Copy())
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' "0" with the message when a cheque chosen in the grid of strXML is chosen twice or was
        ''' posted for collection already; else "-1".
        ''' </summary>
        Public Function PDC_sChequedistinct(ByVal strUnqID As String, ByVal strXML As String) As String()
            Dim seen As New HashSet(Of String)
            For Each r As DataRow In FnGridRows(strXML)
                Dim key As String = FnVal(r, "AcctID") & "/" & FnVal(r, "ChequeNo")
                Dim posted As Boolean = DataAccess.FnScalar(strUnqID, "SELECT 1 FROM BRS_tBillsReceivDet WHERE ChqBrID = @b AND PrdID = @p AND AcctID = @a AND ChequeNo = @c", "@b", FnVal(r, "BrID"), "@p", FnVal(r, "PrdID"),
                    "@a", FnVal(r, "AcctID"), "@c", FnVal(r, "ChequeNo")) IsNot Nothing
                If Not seen.Add(key) OrElse posted Then
                    Return New String() {"0", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(FnVal(r, "ChequeNo") & "|" & FnVal(r, "AcctID"), New StrManip().FNReadResource("PDC001", "", "MSG"))}
                End If
            Next
            Return New String() {"-1", ""}
        End Function

        ''' <summary>The table that keeps the screen's batch, and its key columns (of TBLCONTROL, in the order of the record key).</summary>
        Protected Friend Overridable ReadOnly Property HeaderTable As String = "SAM_tPDCBatch"
        Protected Friend Overridable ReadOnly Property HeaderKeys As String() = {"BrID", "FromChqDt", "ToChqDt"}

        ''' <summary>
        ''' Records the batch of strXML (TBLCONTROL and BRS_tBillsReceivDet) with the approval flags
        ''' given and writes its cheques (FnInsertWork); "0" with message E002 when it exists.
        ''' </summary>
        Public Function FnInsertPDC(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String,
                                    ByVal strApp As String, ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String, ByVal AllowOverride As Object) As String()
            Dim ctl As DataRow = FnFirstRow(strXML, "TBLCONTROL")
            If FnHeaderExists(strUnqID, HeaderKeys.Select(Function(c) FnVal(ctl, c)).ToArray()) Then Return FnMsgReply("0", "E002", strLang, "")
            FnWriteBatch(strUnqID, strXML, New Dictionary(Of String, String) From {{"Approved", strApp}, {"SendToEdit", strSendToEdit}, {"CrtdBy", strUsrID}, {"CrtdDt", strDtTime}})
            Return FnInsertWork(strUnqID, strMnuID, strXML, strDtTime, strUsrID, strApp, strSendToEdit, intHist, strMode, strLang, AllowOverride)
        End Function

        ''' <summary>A batch recorded as approved (strApp "Y") presents the grid's chosen cheques and posts them as bills, as its approval does.</summary>
        Protected Overridable Function FnInsertWork(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String,
                                                    ByVal strApp As String, ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String, ByVal AllowOverride As Object) As String()
            Dim ctl As DataRow = FnFirstRow(strXML, "TBLCONTROL")
            If strApp = "Y" AndAlso FnUpdPDC(strMnuID, strUnqID, strXML, strDtTime, strUsrID, AllowOverride, "N", intHist, strMode, strLang)(0) = "-1" Then
                Call New BRS_DAL.DAL_BillsEnty().FnPDC_sPosting(strUnqID, FnVal(ctl, "BrID"), FnVal(ctl, "ProcessDt"), strUsrID, FnVal(ctl, "ToChqDt"), strMnuID, "", "", FnVal(ctl, "DataGrid1"))
            End If
            Return New String() {"-1", ""}
        End Function

        ''' <summary>True when the batch of these key values is recorded.</summary>
        Friend Function FnHeaderExists(ByVal strUnqID As String, ByVal keyVals() As String) As Boolean
            Return DataAccess.FnScalar(strUnqID, "SELECT 1 FROM " & HeaderTable & FnKeyWhere(), FnKeyPrms(keyVals)) IsNot Nothing
        End Function

        Private Function FnKeyWhere() As String
            Return " WHERE " & String.Join(" AND ", HeaderKeys.Select(Function(c, i) c & " = @k" & i))
        End Function

        Private Function FnKeyPrms(ByVal keyVals() As String) As Object()
            Return HeaderKeys.SelectMany(Function(c, i) New Object() {"@k" & i, If(i < keyVals.Length, keyVals(i), "")}).ToArray()
        End Function

        ''' <summary>Writes the batch of strXML as approved; "0" when strXML holds none.</summary>
        Public Function FnUpdate(ByVal strUnqID As String, ByVal strBrID As String, ByVal strXML As String, ByVal strLang As String) As String()
            Dim n As Integer = FnWriteBatch(strUnqID, strXML, New Dictionary(Of String, String) From {{"Approved", "Y"}, {"SendToEdit", "N"}})
            Return New String() {If(n > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' Marks the cheques that the grid of strXML presents: "Y" waiting for approval, "R"
        ''' rejected, else presented (Status "P") with the approver stamped and, with intHist 1,
        ''' copied into the history. "0" when no cheque of the grid could be marked.
        ''' </summary>
        Public Overridable Function FnUpdPDC(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Object,
                                 ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Dim n As Integer = 0
            For Each r As DataRow In FnGridRows(strXML)
                Dim prms() As Object = {"@b", FnVal(r, "BrID"), "@p", FnVal(r, "PrdID"), "@a", FnVal(r, "AcctID"), "@c", FnVal(r, "ChequeNo"), "@u", strUsrID, "@t", strDtTime}
                Select Case strSendToEdit
                    Case "Y"
                        n += DataAccess.FnExecute(strUnqID, "UPDATE SAM_tPDC SET SendToEdit = 'Y', LSTMODBY = @u, LSTMODDT = @t" & ChqIn & " AND Status = 'O'", prms)
                    Case "R"
                        n += DataAccess.FnExecute(strUnqID, "UPDATE SAM_tPDC SET SendToEdit = 'R'" & ChqIn & " AND SendToEdit = 'Y'", prms)
                    Case Else
                        Dim m As Integer = DataAccess.FnExecute(strUnqID, "UPDATE SAM_tPDC SET Status = 'P', SendToEdit = 'N', LSTAPPRVDBY = @u, LSTAPPRVDDT = @t" & ChqIn & " AND Status = 'O'", prms)
                        If m > 0 AndAlso intHist = 1 Then FnPdcHist(strUnqID, FnVal(r, "BrID"), FnVal(r, "PrdID"), FnVal(r, "AcctID"), "ChequeNo = @c", "@c", FnVal(r, "ChequeNo"))
                        n += m
                End Select
            Next
            Return New String() {If(n > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' Removes the batch strScrMVal (its key values joined by "|") and what it wrote (FnDeleteWork);
        ''' "0" when there is no such batch.
        ''' </summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strStatus As String, ByVal blnStatus As Boolean) As String()
            Dim k() As String = (If(strScrMVal, "") & New String("|"c, HeaderKeys.Length)).Split("|"c).Take(HeaderKeys.Length).ToArray()
            If DataAccess.FnExecute(strUnqID, "DELETE FROM " & HeaderTable & FnKeyWhere(), FnKeyPrms(k)) = 0 Then Return New String() {"0", ""}
            FnDeleteWork(strUnqID, k)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Removes the bills that the batch of these key values posted; their cheques are open again.</summary>
        Protected Overridable Sub FnDeleteWork(ByVal strUnqID As String, ByVal k() As String)
            Dim prms() As Object = {"@b", k(0), "@f", k(1), "@t", k(2)}
            Const Bills As String = " FROM BRS_tBillsReceivDet WHERE BrID = @b AND FromChqDt = @f AND ToChqDt = @t"
            DataAccess.FnExecute(strUnqID, "UPDATE SAM_tPDC SET Status = 'O' WHERE Status = 'P' AND EXISTS (SELECT 1" & Bills & " AND BRS_tBillsReceivDet.PrdID = SAM_tPDC.PrdID " &
                "AND BRS_tBillsReceivDet.AcctID = SAM_tPDC.AcctID AND BRS_tBillsReceivDet.ChequeNo = SAM_tPDC.ChequeNo AND BRS_tBillsReceivDet.ChqBrID = SAM_tPDC.BrID)", prms)
            DataAccess.FnExecute(strUnqID, "DELETE" & Bills, prms)
        End Sub

        ''' <summary>Writes the batch of strXML into its table with the fixed values; the number of rows written.</summary>
        Private Function FnWriteBatch(ByVal strUnqID As String, ByVal strXML As String, ByVal fixedVals As Dictionary(Of String, String)) As Integer
            Dim ds As DataSet = New StrManip().FnXMLToDS(strXML)
            Dim ctl As DataTable = ds.Tables("TBLCONTROL")
            If ctl Is Nothing OrElse ctl.Rows.Count = 0 Then Return 0
            Dim bills As DataRow = If(ds.Tables("BRS_tBillsReceivDet")?.Rows.Count > 0, ds.Tables("BRS_tBillsReceivDet").Rows(0), Nothing)
            For Each c As String In {"BRSPrdId", "BRSAcctId", "TotalChequeAmount", "ToChequeNo"}
                If Not ctl.Columns.Contains(c) Then fixedVals(c) = FnVal(bills, c)
            Next
            Return FnUpsertRows(strUnqID, HeaderTable, ctl, HeaderKeys, fixedVals)
        End Function
    End Class
End Namespace
