Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>
    ''' The documents held for a loan account, such as an acknowledgement of debt (AOD):
    ''' LON_tDocDetails, a row per document type with its received and expiry dates. A row is
    ''' APPROVE "Y" once a checker passed it, SENDTOEDIT "Y" while it waits for one and "R" after a
    ''' rejection. The screen shows the documents as a grid (TBLCONTROL.DocDetl_GrdXml, ITEMDET
    ''' rows in attribute form). Each approval keeps a copy in LON_tDocDetails_H.
    ''' </summary>
    Public Class DAL_LonDocDetl
        Private Const KeyWhr As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a"
        Private Const DocCols As String = "DocTypeID, DocRecDt, ExpDate"

        ''' <summary>The account's documents; "0" with message V023 when it has none.</summary>
        Public Function FnViewAOD(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tDocDetails", "SELECT " & DocCols & ", APPROVE, SENDTOEDIT FROM LON_tDocDetails" & KeyWhr & " ORDER BY DocTypeID",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>"-1" when the account has approved documents to show, else "0".</summary>
        Public Function FnCheckViewAOD(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tDocDetails" & KeyWhr & " AND APPROVE = 'Y'", "@b", strBrID, "@p", strPrdID, "@a", strAcctID) Is Nothing, "0", "-1")
        End Function

        ''' <summary>
        ''' Whether documents may be entered for the account: "0" with message V023 when the account
        ''' does not exist; else "-1" with a row whose first cell is "-1" when its product takes an
        ''' AOD (LON_tAODPrd) and "0" when it does not.
        ''' </summary>
        Public Function FnLON_sInsDocDetl_Validation(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strXML As String) As String()
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tInstEnt" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID) Is Nothing Then Return FnMsgReply("0", "V023", "", "Record")
            Return New String() {"-1", New StrManip().FnDSToXML(DataAccess.FnGetDataSet(strUnqID, "Result",
                "SELECT CASE WHEN EXISTS (SELECT 1 FROM LON_tAODPrd WHERE PrdID = @p) THEN '-1' ELSE '0' END AS Applicable", "@p", strPrdID))}
        End Function

        ''' <summary>Enters the documents of the screen's grid for the account, waiting for approval (SENDTOEDIT strSendToEdit); "0" with message E002 when it has documents already.</summary>
        Public Function FnInsDocDetl(ByVal strUnqID As String, ByVal strSendToEdit As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strXML As String) As String()
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tDocDetails" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID) IsNot Nothing Then Return FnMsgReply("0", "E002", "", "")
            FnWriteGrid(strUnqID, strBrID, strPrdID, strAcctID, strXML, strSendToEdit)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Marks the account's documents waiting for approval (SENDTOEDIT "Y"); the change's grid waits in the queue until the approval writes it.</summary>
        Public Function FnModifyDocDetl(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strXML As String) As String()
            DataAccess.FnExecute(strUnqID, "UPDATE LON_tDocDetails SET SENDTOEDIT = 'Y'" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Inserts the ITEMDET rows of TBLCONTROL.DocDetl_GrdXml in strXML as the account's documents, unapproved.</summary>
        Private Sub FnWriteGrid(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strXML As String, ByVal strSendToEdit As String)
            Dim ctl As DataRow = FnFirstRow(strXML, "TBLCONTROL")
            Dim grid As DataSet = New StrManip().FnXMLToDS(FnVal(ctl, "DocDetl_GrdXml"))
            For Each row As DataRow In If(grid.Tables.Count = 0, New DataRow() {}, grid.Tables(0).Select())
                DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tDocDetails (BrID, PrdID, AcctID, " & DocCols & ", APPROVE, SENDTOEDIT) VALUES (@b, @p, @a, @t, @r, @e, 'N', @s)",
                    "@b", strBrID, "@p", strPrdID, "@a", strAcctID, "@t", FnVal(row, "DocTypeID"), "@r", FnVal(row, "DocRecDt"), "@e", FnVal(row, "ExpDate"), "@s", strSendToEdit)
            Next
        End Sub

        ''' <summary>
        ''' Approves the account's documents waiting for it and keeps a copy in the history: "1", or
        ''' "-1" when none waits. Where the pending entry (FnApprove's reply) is given, its grid
        ''' first replaces the account's documents.
        ''' </summary>
        Public Function FnApproveAOD(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, Optional ByVal strPending As String = "") As String()
            If strPending <> "" Then
                DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tDocDetails" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
                FnWriteGrid(strUnqID, strBrID, strPrdID, strAcctID, New StrManip().FnXMLToDS(strPending).Tables(0).Rows(0)(0), "Y")
            End If
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "UPDATE LON_tDocDetails SET APPROVE = 'Y', REJECT = 'N', SENDTOEDIT = 'N'" & KeyWhr & " AND SENDTOEDIT = 'Y'",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            If n = 0 Then Return New String() {"-1", ""}
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tDocDetails_H SELECT * FROM LON_tDocDetails" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return New String() {"1", ""}
        End Function

        ''' <summary>Marks the account's documents waiting for approval rejected: "1", or "-1" when none waits.</summary>
        Public Function FnRejectAOD(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "UPDATE LON_tDocDetails SET REJECT = 'Y', SENDTOEDIT = 'R'" & KeyWhr & " AND SENDTOEDIT = 'Y'", "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return New String() {If(n = 0, "-1", "1"), ""}
        End Function

        ''' <summary>Deletes the account's documents: "1", or "-1" when it has none.</summary>
        Public Function FnDeleteAOD(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tDocDetails" & KeyWhr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            Return New String() {If(n = 0, "-1", "1"), ""}
        End Function

        ''' <summary>The received and expiry dates of the account's approved AOD (document type 76); "0" with message V023 when it has none.</summary>
        Public Function FnFetchDate(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tDocDetails", "SELECT DocRecDt, ExpDate FROM LON_tDocDetails" & KeyWhr & " AND DocTypeID = '76' AND APPROVE = 'Y'",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>The branch's name (first table, BrName) and the product's (second table, PrdDesc); "0" with message V023 when the branch is unknown.</summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Branch", "SELECT BrName FROM SAM_tBrMst WHERE BrID = @b", "@b", strBrID)
            ds.Tables.Add(DataAccess.FnGetDataSet(strUnqID, "Product", "SELECT PrdDesc FROM LON_tPrdMst WHERE PrdID = @p", "@p", strPrdID).Tables(0).Copy())
            Return FnRowsReply(ds, "")
        End Function

        ''' <summary>
        ''' The account's documents with their approval state, or with strHistID (history, H) the
        ''' copy of that key in the history; "0" with message V023 when there are none.
        ''' </summary>
        Public Function FnAcctStatus_Sel(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                         Optional ByVal strHistID As String = "") As String()
            If strHistID <> "" Then Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tDocDetails", "SELECT rowid AS HistID, * FROM LON_tDocDetails_H WHERE rowid = @h", "@h", strHistID), "")
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tDocDetails", "SELECT * FROM LON_tDocDetails" & KeyWhr & " ORDER BY DocTypeID", "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>
        ''' Writes the document rows of the screen XML's first table with the state columns they
        ''' carry (APPROVE, REJECT, SENDTOEDIT, the stamps): a row is updated, or inserted where the
        ''' account has no document of its type. "-1" with an empty message block.
        ''' </summary>
        Public Function FnChngAcctStatus_UPD(ByVal strXML As String, ByVal AllowOverride As Object) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing
            Call New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, "")
            Dim strUnqID As String = FnUnqID(dsEnv)
            Dim cols As List(Of String) = FnColumns(strUnqID, "LON_tDocDetails").Where(Function(c) ds.Tables(0).Columns.Contains(c)).ToList()
            For Each row As DataRow In ds.Tables(0).Rows
                Dim prms As List(Of Object) = cols.SelectMany(Function(c) New Object() {"@" & c, FnVal(row, c)}).ToList()
                Dim n As Integer = DataAccess.FnExecute(strUnqID, "UPDATE LON_tDocDetails SET " & String.Join(", ", cols.Select(Function(c) c & " = @" & c)) &
                    " WHERE BrID = @BrID AND PrdID = @PrdID AND AcctID = @AcctID AND DocTypeID = @DocTypeID", prms.ToArray())
                If n = 0 Then DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tDocDetails (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", cols.Select(Function(c) "@" & c)) & ")", prms.ToArray())
            Next
            Return New String() {"-1", "<ERRMSG></ERRMSG>"}
        End Function
    End Class
End Namespace
