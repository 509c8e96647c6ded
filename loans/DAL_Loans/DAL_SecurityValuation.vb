Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_Loans
    ''' <summary>
    ''' The valuations of a security (LON_tSecValuation, by ValuationID; history LON_tSecValuation_H). A row
    ''' is Approved "Y" once a checker passed it; SendToEdit is "Y" after a change was made and "R"
    ''' after one was rejected.
    ''' </summary>
    Public Class DAL_SecurityValuation
        Public Property ScrXmlSchema As String

        Private Const Cols As String = "ValuationID, BrID, PrdId, AcctID, SecID, Market_Value, Realize_Value, Appraisal_Value, GuideLine_Value"

        ''' <summary>"-1" when the valuation exists and is approved, else "0".</summary>
        Public Function FnAcctEntApprvdChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strValuationID As String) As String
            Return If(DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tSecValuation WHERE ValuationID = @v AND Approved = 'Y'", "@v", strValuationID) Is Nothing, "0", "-1")
        End Function

        ''' <summary>The valuation: "-1" with its row, "0" when there is none.</summary>
        Public Function Fngetdata(ByVal strScrID As String, ByVal strUnqID As String, ByVal strValuationID As String) As String()
            Return FnRow(DataAccess.FnGetDataSet(strUnqID, "LON_tSecDetl", "SELECT " & Cols & " FROM LON_tSecValuation WHERE ValuationID = @v", "@v", strValuationID))
        End Function

        ''' <summary>A copy from the history by its key: "-1" with the row, "0" when there is none.</summary>
        Public Function FnGetHist(ByVal strHistID As String) As String()
            Return FnRow(DataAccess.FnGetDataSet(Nothing, "LON_tSecDetl", "SELECT " & Cols & " FROM LON_tSecValuation_H WHERE HistID = @h", "@h", strHistID))
        End Function

        ''' <summary>
        ''' Inserts the valuation of the screen XML strXML with the approval flags given; "-1" with
        ''' message P006 (it waits for approval), "0" with E002 when the valuation exists.
        ''' </summary>
        Public Function FnInsSecDetl(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String,
                                     ByVal strApp As String, ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal AllowOverride As String) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Dim row As DataRow = ds.Tables("LON_tSecDetl").Rows(0)
            Dim strLang As String = FnVal(dsEnv.Tables(0).Rows(0), "evUsrBrwLang")
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tSecValuation WHERE ValuationID = @v", "@v", FnVal(row, "ValuationID")) IsNot Nothing Then Return FnMsgReply("0", "E002", strLang, "")
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tSecValuation (" & Cols & ", Approved, SendToEdit, LstModBy, LstModDt) VALUES (@v, @b, @p, @a, @s, @m, @r, @ap, @g, @app, @e, @u, @t)",
                FnValues(row, "@app", strApp, "@e", strSendToEdit, "@u", strUsrID, "@t", strLogDt))
            FnHist(strUnqID, FnVal(row, "ValuationID"), intHist)
            Return FnMsgReply("-1", "P006", strLang, "")
        End Function

        ''' <summary>
        ''' Writes the valuation of strXML. strAuth "N" (approved) and "Y" (changed) write its values,
        ''' "N" also marks it approved; "R" (rejected) writes only the flag. With intHist 1 a copy goes
        ''' to the history. "0" when the valuation does not exist.
        ''' </summary>
        Public Function FnUPDSecDetl(ByVal strScrID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String,
                                     ByVal AllowOverride As String, ByVal strAuth As String, ByVal intHist As Integer) As String()
            Dim row As DataRow = FnFirstRow(strXML, "LON_tSecDetl")
            Dim n As Integer
            If strAuth = "R" Then
                n = DataAccess.FnExecute(strUnqID, "UPDATE LON_tSecValuation SET SendToEdit = 'R', LstModBy = @u, LstModDt = @t WHERE ValuationID = @v",
                    "@v", FnVal(row, "ValuationID"), "@u", strUsrID, "@t", strLogDt)
            Else
                n = DataAccess.FnExecute(strUnqID, "UPDATE LON_tSecValuation SET BrID = @b, PrdId = @p, AcctID = @a, SecID = @s, Market_Value = @m, Realize_Value = @r, " &
                    "Appraisal_Value = @ap, GuideLine_Value = @g, Approved = CASE WHEN @e = 'N' THEN 'Y' ELSE Approved END, SendToEdit = @e, LstModBy = @u, LstModDt = @t " &
                    "WHERE ValuationID = @v", FnValues(row, "@e", strAuth, "@u", strUsrID, "@t", strLogDt))
            End If
            If n = 0 Then Return New String() {"0", ""}
            FnHist(strUnqID, FnVal(row, "ValuationID"), intHist)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Deletes the valuation of strXML (its ValuationID); "0" when there was none.</summary>
        Public Function FnDelete(ByVal strUnqID As String, ByVal strXML As String, ByVal strPkID As String, ByVal strBrID As String, ByVal strID As String) As String()
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tSecValuation WHERE ValuationID = @v", "@v", FnVal(FnFirstRow(strXML, "LON_tSecDetl"), "ValuationID"))
            Return New String() {If(n > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The parameters of the valuation's columns from the row, then those given.</summary>
        Private Function FnValues(ByVal row As DataRow, ByVal ParamArray more() As Object) As Object()
            Dim prms As New List(Of Object) From {"@v", FnVal(row, "ValuationID"), "@b", FnVal(row, "BrID"), "@p", FnVal(row, "PrdId"), "@a", FnVal(row, "AcctID"),
                "@s", FnVal(row, "SecID"), "@m", FnVal(row, "Market_Value"), "@r", FnVal(row, "Realize_Value"), "@ap", FnVal(row, "Appraisal_Value"), "@g", FnVal(row, "GuideLine_Value")}
            prms.AddRange(more)
            Return prms.ToArray()
        End Function

        Private Function FnRow(ByVal ds As DataSet) As String()
            Dim r() As String = FnFoundReply(ds)
            Return If(r(0) = "-1", r, New String() {"0", ""})
        End Function

        Private Sub FnHist(ByVal strUnqID As String, ByVal strValuationID As String, ByVal intHist As Integer)
            If intHist <> 1 Then Return
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tSecValuation_H (" & Cols & ", Approved, SendToEdit, LstModBy, LstModDt) SELECT " & Cols &
                ", Approved, SendToEdit, LstModBy, LstModDt FROM LON_tSecValuation WHERE ValuationID = @v", "@v", strValuationID)
        End Sub
    End Class
End Namespace
