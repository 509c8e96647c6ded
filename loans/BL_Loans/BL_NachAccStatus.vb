Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>
    ''' The rules of a change of status through a NACH mandate: the branch and account number of the
    ''' screen's Lon_tNachmandate are required, and a mandate must exist for them (and for the
    ''' Uniqueid and product where the screen gives them).
    ''' </summary>
    Public Class BL_NachAccStatus
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"1" when the screen XML passes; "-1" with V017 when BrID or AcctID is blank; "0" with V023 when there is no such mandate.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String, ByVal strUsrRole As String) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Dim strLang As String = FnVal(dsEnv.Tables(0).Rows(0), "evUsrBrwLang")
            Dim dt As DataTable = ds.Tables("Lon_tNachmandate")
            Dim row As DataRow = If(dt Is Nothing OrElse dt.Rows.Count = 0, Nothing, dt.Rows(0))
            For Each col As String In {"BrID", "AcctID"}
                If FnVal(row, col) = "" Then Return FnMsgReply("-1", "V017", strLang, FnCaption(col))
            Next
            If DataAccess.FnScalar(strUnqID, "SELECT 1 FROM Lon_tNachmandate WHERE BrID = @b AND AcctID = @a AND (@u = '' OR Uniqueid = @u) AND (@p = '' OR PrdID = @p)",
                    "@b", FnVal(row, "BrID"), "@a", FnVal(row, "AcctID"), "@u", FnVal(row, "Uniqueid"), "@p", FnVal(row, "PrdID")) Is Nothing Then
                Return FnMsgReply("0", "V023", strLang, FnCaption("AcctID"))
            End If
            Return New String() {"1", ""}
        End Function

        Private Function FnCaption(ByVal strCol As String) As String
            Return clsXMLMessage.FnReadCaption(ScrXmlCaption, "Lon_tNachmandate", strCol)
        End Function
    End Class
End Namespace
