Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_Loans
    ''' <summary>
    ''' The loan applications (LON_tLnApplnReg) of a branch and product by application number
    ''' (LANo), with their joint applicants (LON_tLnApplnRegdetl), which the screen carries as the
    ''' ITEMDET rows of TBLCONTROL.GRID_GrdXml. A row is Approved "Y" once a checker passed it;
    ''' SendToEdit is "Y" while a write waits for approval and "R" after one was rejected.
    ''' </summary>
    Public Class DAL_LnApplnReg
        Public Property ScrXmlSchema As String

        Private Const Cols As String = "BrID, PrdID, LANo, CusID, MemNo, Title, Initial, MemLName, ReceiptDate, LnAmt, Approved, SendToEdit, LstModBy, LstModDt"
        Private Const DetCols As String = "JointID, MemberNo, AppFName, AppLName"
        Private Const Key As String = " WHERE BrID = @b AND PrdID = @p AND LANo = @l"

        ''' <summary>The names of the branch and product and the applicant of the application (DLANo), as a table of BrName, PrdDesc and DLANo.</summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strLANo As String, ByVal strOprtn As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tLnApplnReg", "SELECT (SELECT BrName FROM SAM_tBrMst WHERE BrID = @b) AS BrName, " &
                "(SELECT PrdDesc FROM LON_tPrdMst WHERE PrdID = @p) AS PrdDesc, " &
                "(SELECT TRIM(Title || ' ' || Initial || ' ' || MemLName) FROM LON_tLnApplnReg" & Key & ") AS DLANo", "@b", strBrID, "@p", strPrdID, "@l", strLANo), "")
        End Function

        ''' <summary>The application to modify: its row, a TBLCONTROL row for the business date and its joint applicants.</summary>
        Public Function Fngetdata(ByVal strBrID As String, ByVal strPrdID As String, ByVal strUnqID As String, ByVal strLANo As String, ByVal strLang As String) As String()
            Return FnViewdata(strBrID, strPrdID, strUnqID, strLANo, strLang)
        End Function

        ''' <summary>As Fngetdata; "0" with message V023 when there is no such application.</summary>
        Public Function FnViewdata(ByVal strBrID As String, ByVal strPrdID As String, ByVal strUnqID As String, ByVal strLANo As String, ByVal strLang As String) As String()
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tLnApplnReg", "SELECT " & Cols & " FROM LON_tLnApplnReg" & Key, "@b", strBrID, "@p", strPrdID, "@l", strLANo)
            If ds.Tables(0).Rows.Count = 0 Then Return FnMsgReply("0", "V023", strLang, "Record")
            Dim ctl As DataTable = ds.Tables.Add("TBLCONTROL")
            ctl.Columns.Add("BusnsDate", GetType(String))
            ctl.Rows.Add("")
            Dim det As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tLnApplnRegdetl", "SELECT " & DetCols & " FROM LON_tLnApplnRegdetl" & Key & " ORDER BY SlNo",
                "@b", strBrID, "@p", strPrdID, "@l", strLANo)
            ds.Tables.Add(det.Tables(0).Copy())
            Return New String() {"-1", New StrManip().FnDSToXML(ds)}
        End Function

        ''' <summary>A copy from the history by its key; "0" with message V023 when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tLnApplnReg", "SELECT " & Cols & " FROM LON_tLnApplnReg_H WHERE HistID = @h", "@h", strHistID), "")
        End Function

        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strLANo As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "LON_tLnApplnReg", "SELECT SendToEdit, LstModBy, LstModDt FROM LON_tLnApplnReg" & Key,
                "@b", strBrID, "@p", strPrdID, "@l", strLANo), "")
        End Function

        ''' <summary>"-1" when the application was never approved, so it may go; else "0".</summary>
        Public Function FnLnApplnRegseditChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strLANo As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tLnApplnReg" & Key & " AND Approved <> 'Y'", "@b", strBrID, "@p", strPrdID, "@l", strLANo) Is Nothing, "0", "-1")
        End Function

        ''' <summary>
        ''' Inserts the application of strXML and its joint applicants with the approval flags given,
        ''' and a history copy when intHist is 1; "0" with message E002 when the number is taken.
        ''' </summary>
        Public Function FnInsLnApplnReg(ByVal strUnqID As String, ByVal strScrID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal strApp As String,
                                        ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal AllowOverride As String, ByVal strMnuID As String, ByVal strOprtn As String,
                                        ByVal strLang As String, ByVal strChkApp As String) As String()
            Dim ds As DataSet = FnData(strXML)
            Dim row As DataRow = ds.Tables("LON_tLnApplnReg").Rows(0)
            Dim k() As Object = {"@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@l", FnVal(row, "LANo")}
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tLnApplnReg" & Key, k) IsNot Nothing Then Return FnMsgReply("0", "E002", strLang, "")
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tLnApplnReg (" & Cols & ") VALUES (@b, @p, @l, @c, @m, @ti, @i, @n, @r, @a, @ap, @s, @u, @t)",
                k.Concat(FnValues(row)).Concat({"@ap", strApp, "@s", strSendToEdit, "@u", strUsrID, "@t", strLogDt}).ToArray())
            FnSetDetails(strUnqID, ds, k)
            If intHist = 1 Then FnHist(strUnqID, k)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Writes a change. With SendToEdit "N" the values of strXML and its joint applicants are
        ''' written and the row is approved; with "Y" (queued for approval) or "R" (rejected) only
        ''' the flag and the stamp. A history copy follows when intHist is 1; "0" with message V023
        ''' when there is no such application.
        ''' </summary>
        Public Function FnUPDLnApplnReg(ByVal strScrID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal AllowOverride As String,
                                        ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String, ByVal strChkApp As String) As String()
            Dim ds As DataSet = FnData(strXML)
            Dim row As DataRow = ds.Tables("LON_tLnApplnReg").Rows(0)
            Dim k() As Object = {"@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdID"), "@l", FnVal(row, "LANo")}
            Dim n As Integer
            If strSendToEdit = "N" Then
                n = DataAccess.FnExecute(strUnqID, "UPDATE LON_tLnApplnReg SET CusID = @c, MemNo = @m, Title = @ti, Initial = @i, MemLName = @n, ReceiptDate = @r, LnAmt = @a, " &
                    "Approved = 'Y', SendToEdit = 'N', LstModBy = @u, LstModDt = @t" & Key, k.Concat(FnValues(row)).Concat({"@u", strUsrID, "@t", strLogDt}).ToArray())
                If n > 0 Then FnSetDetails(strUnqID, ds, k)
            Else
                n = DataAccess.FnExecute(strUnqID, "UPDATE LON_tLnApplnReg SET SendToEdit = @s, LstModBy = @u, LstModDt = @t" & Key,
                    k.Concat({"@s", strSendToEdit, "@u", strUsrID, "@t", strLogDt}).ToArray())
            End If
            If n = 0 Then Return FnMsgReply("0", "V023", strLang, "Record")
            If intHist = 1 Then FnHist(strUnqID, k)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Deletes the application and its joint applicants; "0" with message V023 when there is none.</summary>
        Public Function FnDelLnApplnReg(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String,
                                        ByVal strLANo As String, ByVal strPurpose As String, ByVal strLang As String) As String()
            Dim k() As Object = {"@b", strBrID, "@p", strPrdID, "@l", strLANo}
            DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tLnApplnRegdetl" & Key, k)
            If DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tLnApplnReg" & Key, k) = 0 Then Return FnMsgReply("0", "V023", strLang, "Record")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>The tables of a screen XML (SCREEN with DATA) or of a DataSet's XML.</summary>
        Private Function FnData(ByVal strXML As String) As DataSet
            If Not strXML.TrimStart().StartsWith("<SCREEN") Then Return New StrManip().FnXMLToDS(strXML)
            Dim env() As Collection = Nothing, ds As DataSet = Nothing
            Call New clsXMLMessage().FuncGetXMLString(strXML, env, ds, "")
            Return ds
        End Function

        Private Function FnValues(ByVal row As DataRow) As Object()
            Return {"@c", FnVal(row, "CusID"), "@m", FnVal(row, "MemNo"), "@ti", FnVal(row, "Title"), "@i", FnVal(row, "Initial"), "@n", FnVal(row, "MemLName"),
                    "@r", FnVal(row, "ReceiptDate"), "@a", FnVal(row, "LnAmt")}
        End Function

        ''' <summary>Replaces the joint applicants of the application by the ITEMDET rows of TBLCONTROL.GRID_GrdXml.</summary>
        Private Sub FnSetDetails(ByVal strUnqID As String, ByVal ds As DataSet, ByVal k() As Object)
            Dim ctl As DataTable = ds.Tables("TBLCONTROL")
            Dim grid As String = If(ctl Is Nothing OrElse ctl.Rows.Count = 0, "", FnVal(ctl.Rows(0), "GRID_GrdXml"))
            DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tLnApplnRegdetl" & Key, k)
            If grid = "" Then Return
            Dim items As DataTable = New StrManip().FnXMLToDS(grid).Tables("ITEMDET")
            If items Is Nothing Then Return
            For i As Integer = 0 To items.Rows.Count - 1
                Dim r As DataRow = items.Rows(i)
                DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tLnApplnRegdetl (BrID, PrdID, LANo, SlNo, " & DetCols & ") VALUES (@b, @p, @l, @sl, @j, @mn, @f, @ln)",
                    k.Concat({"@sl", i + 1, "@j", FnVal(r, "JointID"), "@mn", FnVal(r, "MemberNo"), "@f", FnVal(r, "AppFName"), "@ln", FnVal(r, "AppLName")}).ToArray())
            Next
        End Sub

        Private Sub FnHist(ByVal strUnqID As String, ByVal k() As Object)
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tLnApplnReg_H (" & Cols & ") SELECT " & Cols & " FROM LON_tLnApplnReg" & Key, k)
        End Sub
    End Class
End Namespace
