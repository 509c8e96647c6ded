Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BRValidation
    ''' <summary>
    ''' Business rules kept as data: each row of LON_tBRRule names a table of the screen data, the
    ''' operation it applies to ("*" for any) and a query that gives a true value (not null, not 0)
    ''' when the rule holds. The query reads the row's values as @Column parameters, and @MnuID,
    ''' @OprTag, @UsrID, @BrID and @DtTime from the call (a column of the row of the same name takes its place).
    ''' </summary>
    Public Class ClsBRValidation
        ''' <summary>"-1" when every rule holds for every row, else "0" with the broken rules' messages in an ERRMSG block.</summary>
        Public Function FnBrValidation(ByVal strMnuID As String, ByVal strXML As String, ByVal strMode As String, ByVal strUnqID As String, ByVal strLang As String,
                                       Optional ByVal AllowOverride As Object = False, Optional ByVal strCaption As String = "", Optional ByVal strDtTime As String = "",
                                       Optional ByVal strUsrID As String = "", Optional ByVal strMnuID2 As String = "", Optional ByVal strBrID As String = "") As String()
            Dim ds As DataSet = New StrManip().FnXMLToDS(strXML)
            Dim objMsg As New clsXMLMessage
            Dim strErr As String = "<ERRMSG></ERRMSG>"
            Dim ok As Boolean = True
            For Each dt As DataTable In ds.Tables
                Dim rules As DataSet = DataAccess.FnGetDataSet(strUnqID, "Rule", "SELECT RuleSql, MsgCode, MsgParam FROM LON_tBRRule WHERE TblName = @t AND OprTag IN (@o, '*')",
                    "@t", dt.TableName, "@o", strMode)
                For Each rule As DataRow In rules.Tables(0).Rows
                    For Each row As DataRow In dt.Rows
                        Dim prms As New List(Of Object) From {"@MnuID", strMnuID, "@OprTag", strMode, "@UsrID", strUsrID, "@BrID", strBrID, "@DtTime", strDtTime}
                        For Each col As DataColumn In dt.Columns
                            Dim at As Integer = prms.IndexOf("@" & col.ColumnName)
                            If at >= 0 AndAlso at Mod 2 = 0 Then prms.RemoveRange(at, 2)
                            prms.Add("@" & col.ColumnName)
                            prms.Add(row(col))
                        Next
                        Dim v As String = DataAccess.FnScalar(strUnqID, CStr(rule("RuleSql")), prms.ToArray())
                        If v Is Nothing OrElse v = "0" Then
                            ok = False
                            Dim code As String = CStr(rule("MsgCode"))
                            Dim text As String = clsXMLMessage.FnAssgnMsgParam(FnVal(rule, "MsgParam"), New StrManip().FNReadResource(code, strLang, "MSG"))
                            strErr = objMsg.FuncAppendMessage(strErr, code, "VALIDATION", text)
                        End If
                    Next
                Next
            Next
            Return New String() {If(ok, "-1", "0"), strErr}
        End Function
    End Class
End Namespace
