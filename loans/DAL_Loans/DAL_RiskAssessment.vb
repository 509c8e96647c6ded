Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_Loans
    ''' <summary>
    ''' The risk assessments of accounts (BRS_tInstEnt), one per branch, product and account, with
    ''' the number drawn when it was made (SeqNo). SendToEdit is "Y" while a write waits for a
    ''' checker, "R" after one was rejected, else "N". Every write keeps a copy in BRS_tInstEnt_H.
    ''' </summary>
    Public Class DAL_RiskAssessment
        Public Property ScrXmlSchema As String

        Protected Const Cols As String = "BrID, PrdID, AcctID, SeqNo, OBnkID, OBrID, AcctName, SigAuthority, BnkAcctID, AcctOpeningDate, Status, SendToEdit, LstModBy, LstModDt"
        Private Const Where As String = " WHERE BrID = @b AND PrdID = @p AND AcctID = @a"

        ''' <summary>Whether the screen queues a create for approval; one that it does not queue is stored approved.</summary>
        Protected Overridable ReadOnly Property CreateQueued As Boolean = True

        ''' <summary>The account that a row of the screen stands for: its AcctID.</summary>
        Protected Overridable Function FnAcctID(ByVal row As DataRow) As String
            Return FnVal(row, "AcctID")
        End Function

        ''' <summary>"-1" when the assessment exists, else "0".</summary>
        Public Function FnBRSAcctCreationChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM BRS_tInstEnt" & Where, "@b", strBrID, "@p", strPrdID, "@a", strAcctID) Is Nothing, "0", "-1")
        End Function

        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "BRS_tInstEnt", "SELECT SendToEdit, LstModBy, LstModDt FROM BRS_tInstEnt" & Where, "@b", strBrID, "@p", strPrdID, "@a", strAcctID), "")
        End Function

        ''' <summary>The assessment to modify, as a DataSet's XML: no table when there is none.</summary>
        Public Function FuncBRS_sSelAcctCreation(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return New StrManip().FnDSToXML(DataAccess.FnGetDataSet(strUnqID, "BRS_tInstEnt", "SELECT " & Cols & " FROM BRS_tInstEnt" & Where, "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
        End Function

        ''' <summary>The assessment to view, with the screen's TBLCONTROL (its address list HAddTr empty); no table when there is none.</summary>
        Public Function FuncBRS_sSelAcctCreationVW(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "BRS_tInstEnt", "SELECT " & Cols & " FROM BRS_tInstEnt" & Where, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim ctl As DataTable = ds.Tables.Add("TBLCONTROL")
                ctl.Columns.Add("HAddTr", GetType(String))
                ctl.Rows.Add("")
            End If
            Return New StrManip().FnDSToXML(ds)
        End Function

        ''' <summary>A copy from the history by its key, without the key columns, which the screen keeps; no table when there is none.</summary>
        Public Function FuncBRS_sSelAcctCreation_H(ByVal strUnqID As String, ByVal strHistID As String) As String
            Return New StrManip().FnDSToXML(DataAccess.FnGetDataSet(strUnqID, "BRS_tInstEnt", "SELECT SeqNo, OBnkID, OBrID, AcctName, SigAuthority, BnkAcctID, AcctOpeningDate, Status, " &
                "SendToEdit, LstModBy, LstModDt FROM BRS_tInstEnt_H WHERE HistID = @h", "@h", strHistID))
        End Function

        ''' <summary>What the loan account's records tell of it: occupation, income appraised, purpose, sanctioned IIR and LCR; "0" when none.</summary>
        Public Function FuncLON_sSelMIS(ByVal strUnqID As String, ByVal strAcctID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT occup, SANC_IIR, incomeapp, Purpose, SANC_LCR FROM LON_tAcctMIS WHERE AcctID = @a", "@a", strAcctID), "")
        End Function

        ''' <summary>
        ''' Inserts the assessment of the screen XML under the number drawn, pending ("Y") when the
        ''' screen queues it and its menu needs approval; "0" with message E002 when it exists.
        ''' </summary>
        Public Function FuncBRS_sINSAcctCreation(ByVal strUnqID As String, ByVal strSeqNo As String, ByVal strXML As String, ByVal AllowOverride As String) As String()
            Dim env As DataRow = Nothing, row As DataRow = Nothing
            FnRead(strXML, env, row)
            If FnBRSAcctCreationChk(strUnqID, FnVal(row, "BrID"), FnVal(row, "PrdID"), FnAcctID(row)) = "-1" Then Return FnMsgReply("0", "E002", FnVal(env, "evUsrBrwLang"), "")
            DataAccess.FnExecute(strUnqID, "INSERT INTO BRS_tInstEnt (" & Cols & ") VALUES (@b, @p, @a, @q, @ob, @obr, @n, @s, @ba, @od, @st, @e, @u, @t)",
                "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnAcctID(row), "@q", strSeqNo, "@ob", FnVal(row, "OBnkID"), "@obr", FnVal(row, "OBrID"),
                "@n", FnVal(row, "AcctName"), "@s", FnVal(row, "SigAuthority"), "@ba", FnVal(row, "BnkAcctID"), "@od", FnVal(row, "AcctOpeningDate"), "@st", FnVal(row, "Status"),
                "@e", If(CreateQueued, FnPending(strUnqID, env), "N"), "@u", FnVal(env, "evUsrId"), "@t", FnVal(env, "evDateTime"))
            FnHist(strUnqID, row)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Sets SendToEdit of the assessment by the operation: "R" on a reject, "N" on an approval,
        ''' else "Y" when the menu needs approval; only with "N" are the values of the screen XML
        ''' written. "0" with message V023 when there is no such assessment.
        ''' </summary>
        Public Function FuncBRS_sUpdAcctCreation(ByVal strUnqID As String, ByVal strPkID As String, ByVal strXML As String, ByVal AllowOverride As String) As String()
            Dim env As DataRow = Nothing, row As DataRow = Nothing
            FnRead(strXML, env, row)
            Dim strEdit As String = FnEditFlag(FnVal(env, "evOprtnTag"), strUnqID, env)
            Dim n As Integer
            If strEdit = "N" Then
                n = DataAccess.FnExecute(strUnqID, "UPDATE BRS_tInstEnt SET OBnkID = @ob, OBrID = @obr, AcctName = @n, SigAuthority = @s, BnkAcctID = @ba, AcctOpeningDate = @od, " &
                    "Status = @st, SendToEdit = @e, LstModBy = @u, LstModDt = @t" & Where, "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnAcctID(row),
                    "@ob", FnVal(row, "OBnkID"), "@obr", FnVal(row, "OBrID"), "@n", FnVal(row, "AcctName"), "@s", FnVal(row, "SigAuthority"), "@ba", FnVal(row, "BnkAcctID"),
                    "@od", FnVal(row, "AcctOpeningDate"), "@st", FnVal(row, "Status"), "@e", strEdit, "@u", FnVal(env, "evUsrId"), "@t", FnVal(env, "evDateTime"))
            Else
                n = DataAccess.FnExecute(strUnqID, "UPDATE BRS_tInstEnt SET SendToEdit = @e, LstModBy = @u, LstModDt = @t" & Where, "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"),
                    "@a", FnAcctID(row), "@e", strEdit, "@u", FnVal(env, "evUsrId"), "@t", FnVal(env, "evDateTime"))
            End If
            If n = 0 Then Return FnMsgReply("0", "V023", FnVal(env, "evUsrBrwLang"), "Record")
            FnHist(strUnqID, row)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Deletes the assessment; "0" with message V023 when there is none.</summary>
        Public Function FuncBRS_sDelAcctCreation(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            If DataAccess.FnExecute(strUnqID, "DELETE FROM BRS_tInstEnt" & Where, "@b", strBrID, "@p", strPrdID, "@a", strAcctID) > 0 Then Return New String() {"-1", ""}
            Return FnMsgReply("0", "V023", "", "Record")
        End Function

        ''' <summary>SendToEdit after a write: "R" on a reject, "N" on an approval, else as the menu needs approval.</summary>
        Private Function FnEditFlag(ByVal strOprtn As String, ByVal strUnqID As String, ByVal env As DataRow) As String
            If strOprtn = "R" Then Return "R"
            If strOprtn = "A" Then Return "N"
            Return FnPending(strUnqID, env)
        End Function

        ''' <summary>"Y" when the request's menu needs approval, else "N".</summary>
        Private Function FnPending(ByVal strUnqID As String, ByVal env As DataRow) As String
            Return If(New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnChkApprv(strUnqID, FnVal(env, "evMnuId"))(0) <> "0", "Y", "N")
        End Function

        Private Sub FnRead(ByVal strXML As String, ByRef env As DataRow, ByRef row As DataRow)
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, "")
            env = dsEnv.Tables(0).Rows(0)
            Dim dt As DataTable = ds.Tables("BRS_tInstEnt")
            row = If(dt Is Nothing OrElse dt.Rows.Count = 0, Nothing, dt.Rows(0))
        End Sub

        Private Sub FnHist(ByVal strUnqID As String, ByVal row As DataRow)
            DataAccess.FnExecute(strUnqID, "INSERT INTO BRS_tInstEnt_H (" & Cols & ") SELECT " & Cols & " FROM BRS_tInstEnt" & Where,
                "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@a", FnAcctID(row))
        End Sub
    End Class
End Namespace
