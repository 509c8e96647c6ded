Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

''' <summary>
''' What the demand screens share: a demand (LON_tDemandHdr) raised on a loan account, keyed by
''' branch, product, account and header number, with its charge lines (LON_tDemandDet), which the
''' screens carry as a grid XML in a TBLCONTROL column.
''' </summary>
Friend Module DemandCommon
    Friend Const HdrKey As String = "BrID = @b AND PrdID = @p AND AcctID = @a AND DemandHdrID = @h"

    ''' <summary>
    ''' The row of the first element named strTable in an XML: a screen XML (SCREEN/DATA/table) or
    ''' a DataSet's XML (DATA/table); Nothing when there is none.
    ''' </summary>
    Friend Function FnRowOf(ByVal strXML As String, ByVal strTable As String) As DataRow
        Dim doc As New XmlDocument
        doc.LoadXml(strXML)
        Dim node As XmlNode = doc.SelectSingleNode("//" & strTable)
        Return If(node Is Nothing, Nothing, FnFirstRow("<R>" & node.OuterXml & "</R>", strTable))
    End Function

    ''' <summary>The header key of a row, as parameters of HdrKey.</summary>
    Private Function FnKeyPrms(ByVal row As DataRow) As Object()
        Return {"@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnVal(row, "AcctID"), "@h", FnVal(row, "DemandHdrID")}
    End Function

    ''' <summary>
    ''' The rules of a demand header (LON_tDemandHdr of the screen XML): branch, product and account
    ''' are required. "0" with the message when one is missing; "1" when the demand exists; "-1"
    ''' when it is new (no header number yet, or one that is not stored).
    ''' </summary>
    Friend Function FnDemandValdtn(ByVal strUnqID As String, ByVal strXML As String, ByVal strCaption As String) As String()
        Dim row As DataRow = FnRowOf(strXML, "LON_tDemandHdr")
        Dim env As DataRow = FnRowOf(strXML, "ENVVAR")
        For Each col As String In {"BrID", "PrdID", "AcctID"}
            If FnVal(row, col) = "" Then Return FnMsgReply("0", "V017", FnVal(env, "evUsrBrwLang"), clsXMLMessage.FnReadCaption(strCaption, "LON_tDemandHdr", col))
        Next
        Dim exists As Boolean = DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tDemandHdr WHERE " & HdrKey, FnKeyPrms(row)) IsNot Nothing
        Return New String() {If(exists, "1", "-1"), ""}
    End Function

    ''' <summary>"Y" when the loan account exists and has a loan amount above 0 (a demand may be raised on it), else "N".</summary>
    Friend Function FnLoanAmtChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
        Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tInstEnt WHERE BrID = @b AND PrdID = @p AND AcctID = @a AND CAST(COALESCE(NULLIF(LnAmt, ''), 0) AS REAL) > 0",
            "@b", strBrID, "@p", strPrdID, "@a", strAcctID) Is Nothing, "N", "Y")
    End Function

    ''' <summary>A charge (of the product, where one is given): "1" with its option type, or "-1" when there is none.</summary>
    Friend Function FnChargeDetl(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strChargeID As String) As String()
        Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tPrdChrg", "SELECT ChargeID, ChrgDesc, OptnType, OptnTypeID FROM LON_tPrdChrg " &
            "WHERE ChargeID = @c AND (@p = '' OR PrdID = @p) ORDER BY PrdID LIMIT 1", "@c", strChargeID, "@p", If(strPrdID, ""))
        Return FnFoundReply(ds)
    End Function

    ''' <summary>"1" with the DataSet's XML when it has rows, else "-1" (the demand screens' sign for nothing found).</summary>
    Private Function FnFoundReply(ByVal ds As DataSet) As String()
        Return New String() {If(ds.Tables(0).Rows.Count = 0, "-1", "1"), New StrManip().FnDSToXML(ds)}
    End Function

    ''' <summary>The charge lines of a demand (table ITEMDET), each with the demand's business date: "1", or "-1" when the demand does not exist.</summary>
    Friend Function FnDemandLines(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strHdrID As String) As String()
        Return FnFoundReply(DataAccess.FnGetDataSet(strUnqID, "ITEMDET", "SELECT d.DemandHdrID, d.ChargeID, d.OptnType, d.OptnTypeID, d.DemAmt, h.BusnDt FROM LON_tDemandHdr h " &
            "LEFT JOIN LON_tDemandDet d ON d.BrID = h.BrID AND d.PrdID = h.PrdID AND d.AcctID = h.AcctID AND d.DemandHdrID = h.DemandHdrID " &
            "WHERE h.BrID = @b AND h.PrdID = @p AND h.AcctID = @a AND h.DemandHdrID = @h", "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@h", strHdrID))
    End Function

    ''' <summary>A copy from the history by its key: table "Table" with the header, then its lines; "1", or "-1" when there is none.</summary>
    Friend Function FnDemandHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
        Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT DemandHdrID, BusnDt FROM LON_tDemandHdr_H WHERE HistID = @i", "@i", strHistID)
        If ds.Tables(0).Rows.Count = 0 Then Return New String() {"-1", ""}
        ds.Tables.Add(DataAccess.FnGetDataSet(strUnqID, "Lines", "SELECT ChargeID, OptnType, OptnTypeID, DemAmt FROM LON_tDemandDet_H WHERE HistID = @i", "@i", strHistID).Tables(0).Copy())
        Return FnFoundReply(ds)
    End Function

    ''' <summary>The approval state of demands selected by strWhere: "1" with SendToEdit, LstModBy and LstModDt, or "0" when there is none.</summary>
    Friend Function FnDemandRecStat(ByVal strUnqID As String, ByVal strWhere As String, ByVal ParamArray prms() As Object) As String()
        Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tDemandHdr", "SELECT SendToEdit, LstModBy, LstModDt FROM LON_tDemandHdr WHERE " & strWhere & " LIMIT 1", prms)
        Return New String() {If(ds.Tables(0).Rows.Count = 0, "0", "1"), New StrManip().FnDSToXML(ds)}
    End Function

    ''' <summary>True when a demand selected by strWhere is in that state (e.g. "Approved = 'Y'").</summary>
    Friend Function FnDemandIs(ByVal strUnqID As String, ByVal strWhere As String, ByVal ParamArray prms() As Object) As Boolean
        Return DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tDemandHdr WHERE " & strWhere, prms) IsNot Nothing
    End Function

    ''' <summary>
    ''' Writes a new demand of strXML (its header and the lines of the grid in TBLCONTROL column
    ''' strGridCol) with the approval flags given, and keeps a copy in the history when it is
    ''' approved. When the demand exists, only its SendToEdit flag and stamp are written (a change
    ''' that waits for approval).
    ''' </summary>
    Friend Function FnSaveDemand(ByVal strUnqID As String, ByVal strXML As String, ByVal strGridCol As String, ByVal strUsrID As String, ByVal strDtTime As String,
                                 ByVal strApprove As String, ByVal strSendToEdit As String) As String()
        Dim row As DataRow = FnRowOf(strXML, "LON_tDemandHdr")
        Dim key() As Object = FnKeyPrms(row)
        If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tDemandHdr WHERE " & HdrKey, key) IsNot Nothing Then
            DataAccess.FnExecute(strUnqID, "UPDATE LON_tDemandHdr SET SendToEdit = @s, LstModBy = @u, LstModDt = @t WHERE " & HdrKey,
                key.Concat(New Object() {"@s", strSendToEdit, "@u", strUsrID, "@t", strDtTime}).ToArray())
            Return New String() {"-1", ""}
        End If
        DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tDemandHdr (BrID, PrdID, AcctID, DemandHdrID, BusnDt, Approved, SendToEdit, LstModBy, LstModDt) VALUES (@b, @p, @a, @h, @d, @ap, @s, @u, @t)",
            key.Concat(New Object() {"@d", FnVal(row, "BusnDt"), "@ap", strApprove, "@s", strSendToEdit, "@u", strUsrID, "@t", strDtTime}).ToArray())
        FnWriteLines(strUnqID, strXML, strGridCol, key)
        If strApprove = "Y" Then FnDemandHistCopy(strUnqID, key)
        Return New String() {"-1", ""}
    End Function

    ''' <summary>
    ''' Writes a change of a demand. With SendToEdit "N" (a direct change or an approval) the
    ''' header and the grid's lines of strXML are written, the demand is approved and a copy goes to
    ''' the history; with another flag ("R" after a rejection) only the flag and the stamp are
    ''' written. "0" with message V023 when the demand does not exist.
    ''' </summary>
    Friend Function FnWriteDemand(ByVal strUnqID As String, ByVal strXML As String, ByVal strGridCol As String, ByVal strUsrID As String, ByVal strDtTime As String,
                                  ByVal strSendToEdit As String, ByVal strLang As String) As String()
        Dim row As DataRow = FnRowOf(strXML, "LON_tDemandHdr")
        Dim key() As Object = FnKeyPrms(row)
        Dim n As Integer
        If strSendToEdit = "N" Then
            n = DataAccess.FnExecute(strUnqID, "UPDATE LON_tDemandHdr SET BusnDt = COALESCE(NULLIF(@d, ''), BusnDt), Approved = 'Y', SendToEdit = 'N', LstModBy = @u, LstModDt = @t WHERE " & HdrKey,
                key.Concat(New Object() {"@d", FnVal(row, "BusnDt"), "@u", strUsrID, "@t", strDtTime}).ToArray())
            If n > 0 Then
                DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tDemandDet WHERE " & HdrKey, key)
                FnWriteLines(strUnqID, strXML, strGridCol, key)
                FnDemandHistCopy(strUnqID, key)
            End If
        Else
            n = DataAccess.FnExecute(strUnqID, "UPDATE LON_tDemandHdr SET SendToEdit = @s, LstModBy = @u, LstModDt = @t WHERE " & HdrKey,
                key.Concat(New Object() {"@s", strSendToEdit, "@u", strUsrID, "@t", strDtTime}).ToArray())
        End If
        If n = 0 Then Return FnMsgReply("0", "V023", strLang, "Demand")
        Return New String() {"-1", ""}
    End Function

    ''' <summary>Inserts the lines of the grid XML in the TBLCONTROL column strGridCol, but those marked deleted (GrdRecStatus "D").</summary>
    Private Sub FnWriteLines(ByVal strUnqID As String, ByVal strXML As String, ByVal strGridCol As String, ByVal key() As Object)
        Dim strGrid As String = FnVal(FnRowOf(strXML, "TBLCONTROL"), strGridCol)
        If strGrid.Trim() = "" Then Return
        Dim grid As DataSet = New StrManip().FnXMLToDS(strGrid)
        If grid.Tables.Count = 0 Then Return
        For Each line As DataRow In grid.Tables(0).Rows
            If FnVal(line, "GrdRecStatus") = "D" OrElse FnVal(line, "ChargeID") = "" Then Continue For
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tDemandDet (BrID, PrdID, AcctID, DemandHdrID, ChargeID, OptnType, OptnTypeID, DemAmt) VALUES (@b, @p, @a, @h, @c, @o, @oi, @m)",
                key.Concat(New Object() {"@c", FnVal(line, "ChargeID"), "@o", FnVal(line, "OptnType"), "@oi", FnVal(line, "OptnTypeID"), "@m", FnVal(line, "DemAmt")}).ToArray())
        Next
    End Sub

    Private Sub FnDemandHistCopy(ByVal strUnqID As String, ByVal key() As Object)
        DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tDemandHdr_H (BrID, PrdID, AcctID, DemandHdrID, BusnDt, Approved, SendToEdit, LstModBy, LstModDt) " &
            "SELECT BrID, PrdID, AcctID, DemandHdrID, BusnDt, Approved, SendToEdit, LstModBy, LstModDt FROM LON_tDemandHdr WHERE " & HdrKey, key)
        Dim strHistID As String = DataAccess.FnScalar(strUnqID, "SELECT MAX(HistID) FROM LON_tDemandHdr_H WHERE " & HdrKey, key)
        DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tDemandDet_H (HistID, ChargeID, OptnType, OptnTypeID, DemAmt) SELECT @i, ChargeID, OptnType, OptnTypeID, DemAmt " &
            "FROM LON_tDemandDet WHERE " & HdrKey, key.Concat(New Object() {"@i", strHistID}).ToArray())
    End Sub

    ''' <summary>Deletes a demand and its lines: "-1", or "0" with message V023 when it does not exist.</summary>
    Friend Function FnDeleteDemand(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strHdrID As String, ByVal strLang As String) As String()
        Dim key() As Object = {"@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@h", strHdrID}
        DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tDemandDet WHERE " & HdrKey, key)
        If DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tDemandHdr WHERE " & HdrKey, key) = 0 Then Return FnMsgReply("0", "V023", strLang, "Demand")
        Return New String() {"-1", ""}
    End Function
End Module
