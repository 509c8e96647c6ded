Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_Loans
    ''' <summary>
    ''' The advocates (SAM_tAdvDetl, by AdvId; history SAM_tAdvDetl_H). Approve is "Y" once a
    ''' checker passed the advocate; SendToEdit is "Y" after a change, "R" after a rejection.
    ''' </summary>
    Public Class DAL_AdvDetl
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>The advocate's change flag and stamp (SendToEdit, LstModBy, LstModDt).</summary>
        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAdvId As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "SAM_tAdvDetl", "SELECT SendToEdit, LstModBy, LstModDt FROM SAM_tAdvDetl WHERE AdvId = @a", "@a", strAdvId), "")
        End Function

        ''' <summary>The advocate to modify: "-1" with the row, "0" when there is none.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strAdvId As String) As String()
            Dim r() As String = FnFoundReply(FnSelect(strUnqID, "SAM_tAdvDetl", "AdvId", strAdvId))
            Return If(r(0) = "-1", r, New String() {"0", ""})
        End Function

        ''' <summary>The advocate to view; "0" with message V023 when there is none.</summary>
        Public Function FnViewdata(ByVal strScrID As String, ByVal strUnqID As String, ByVal strBrID As String, ByVal strAdvId As String, ByVal strLang As String) As String()
            Return FnRowsReply(FnSelect(strUnqID, "SAM_tAdvDetl", "AdvId", strAdvId), strLang)
        End Function

        ''' <summary>A copy from the history by its key; "0" with message V023 when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Dim ds As DataSet = FnSelect(strUnqID, "SAM_tAdvDetl_H", "HistID", strHistID)
            ds.Tables(0).Columns.Remove("HistID")
            Return FnRowsReply(ds, "")
        End Function

        ''' <summary>The name of the branch (BrName) and of the advocate (AdvocateName).</summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAdvId As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "SAM_tAdvDetl", "SELECT b.BrName, a.AdvLName AS AdvocateName FROM SAM_tAdvDetl a " &
                "LEFT JOIN SAM_tBrMst b ON b.BrID = @b WHERE a.AdvId = @a", "@b", strBrID, "@a", strAdvId), "")
        End Function

        ''' <summary>The name of the branch (BrName).</summary>
        Public Function FnGetDescFldBr(ByVal strUnqID As String, ByVal strBrID As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "SAM_tBrMst", "SELECT BrName FROM SAM_tBrMst WHERE BrID = @b", "@b", strBrID), "")
        End Function

        ''' <summary>
        ''' Inserts the advocate of the screen XML with the flags it carries (Approve, SendToEdit,
        ''' ...); an approved one (strTag "Y") is copied to the history. "0" with E002 when the id exists.
        ''' </summary>
        Public Function FnInsAdvDetl(ByVal strUnqID As String, ByVal strXML As String, ByVal strTag As String) As String()
            Dim row As DataRow = FnScreenRow(strXML)
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM SAM_tAdvDetl WHERE AdvId = @a", "@a", FnVal(row, "AdvId")) IsNot Nothing Then Return FnMsgReply("0", "E002", "", "")
            Dim cols As List(Of String) = FnColumns(strUnqID, "SAM_tAdvDetl").Where(Function(c) row.Table.Columns.Contains(c)).ToList()
            DataAccess.FnExecute(strUnqID, "INSERT INTO SAM_tAdvDetl (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", cols.Select(Function(c) "@" & c)) & ")",
                FnParams(row, cols, Nothing))
            If strTag = "Y" Then FnHist(strUnqID, FnVal(row, "AdvId"))
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Writes a change of the advocate, setting SendToEdit to strSendToEdit and Approve to
        ''' strApprove: for strOprtn "MC" and "A" with the values of the screen XML, for "R" the flags
        ''' alone. An approval ("A") stamps the checker and keeps a copy in the history. "0" with V023
        ''' when the advocate does not exist.
        ''' </summary>
        Public Function FnUPDAdvDetl(ByVal strUnqID As String, ByVal strXML As String, ByVal strSendToEdit As String, ByVal strApprove As String, ByVal strOprtn As String,
                                     ByVal strLang As String, ByVal AllowOverride As String) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Dim row As DataRow = ds.Tables("SAM_tAdvDetl").Rows(0)
            Dim env As DataRow = dsEnv.Tables(0).Rows(0)
            Dim flags As New Dictionary(Of String, String) From {{"SendToEdit", strSendToEdit}, {"Approve", strApprove}, {"Reject", If(strOprtn = "R", "Y", "N")}}
            If strOprtn = "A" Then
                flags("LstApprvdBy") = FnVal(env, "evUsrId")
                flags("LstApprvdDt") = FnVal(env, "evDateTime")
            Else
                flags("LstModBy") = FnVal(env, "evUsrId")
                flags("LstModDt") = FnVal(env, "evDateTime")
            End If
            Dim cols As List(Of String) = If(strOprtn = "R", New List(Of String),
                FnColumns(strUnqID, "SAM_tAdvDetl").Where(Function(c) c <> "AdvId" AndAlso row.Table.Columns.Contains(c) AndAlso Not flags.Keys.Contains(c, StringComparer.OrdinalIgnoreCase)).ToList())
            Dim sets As IEnumerable(Of String) = cols.Concat(flags.Keys).Select(Function(c) c & " = @" & c)
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "UPDATE SAM_tAdvDetl SET " & String.Join(", ", sets) & " WHERE AdvId = @AdvId",
                FnParams(row, cols.Concat({"AdvId"}).ToList(), flags))
            If n = 0 Then Return FnMsgReply("0", "V023", strLang, "Record")
            If strOprtn = "A" Then FnHist(strUnqID, FnVal(row, "AdvId"))
            Return New String() {"-1", ""}
        End Function

        ''' <summary>The advocate row of a screen XML.</summary>
        Private Function FnScreenRow(ByVal strXML As String) As DataRow
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Return ds.Tables("SAM_tAdvDetl").Rows(0)
        End Function

        ''' <summary>@Column parameters for the row's columns, then for the values given.</summary>
        Private Function FnParams(ByVal row As DataRow, ByVal cols As List(Of String), ByVal more As Dictionary(Of String, String)) As Object()
            Dim prms As New List(Of Object)
            For Each c As String In cols
                prms.Add("@" & c)
                prms.Add(FnVal(row, c))
            Next
            If more IsNot Nothing Then
                For Each kv In more
                    prms.Add("@" & kv.Key)
                    prms.Add(kv.Value)
                Next
            End If
            Return prms.ToArray()
        End Function

        Private Function FnSelect(ByVal strUnqID As String, ByVal strTable As String, ByVal strKey As String, ByVal strValue As String) As DataSet
            Return DataAccess.FnGetDataSet(strUnqID, "SAM_tAdvDetl", "SELECT * FROM " & strTable & " WHERE " & strKey & " = @k", "@k", strValue)
        End Function

        Private Sub FnHist(ByVal strUnqID As String, ByVal strAdvId As String)
            Dim list As String = String.Join(", ", FnColumns(strUnqID, "SAM_tAdvDetl"))
            DataAccess.FnExecute(strUnqID, "INSERT INTO SAM_tAdvDetl_H (" & list & ") SELECT " & list & " FROM SAM_tAdvDetl WHERE AdvId = @a", "@a", strAdvId)
        End Sub
    End Class
End Namespace
