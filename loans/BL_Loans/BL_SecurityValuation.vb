Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_Loans
    ''' <summary>The rules of a security valuation: the security and the valuation id are required.</summary>
    Public Class BL_SecurityValuation
        Public Property ScrXmlSchema As String

        ''' <summary>"0" with message V017 when SecID or ValuationID is empty; else "-1" when the valuation exists, "1" when it does not.</summary>
        Public Function FnRecValdtn(ByVal strXML As String, ByVal strUnqID As String) As String()
            Dim dsEnv As DataSet = Nothing, ds As DataSet = Nothing, strErr As String = ""
            Call New clsXMLMessage().FuncGetXMLString(strXML, dsEnv, ds, strErr)
            Dim row As DataRow = If(ds.Tables("LON_tSecDetl") Is Nothing OrElse ds.Tables("LON_tSecDetl").Rows.Count = 0, Nothing, ds.Tables("LON_tSecDetl").Rows(0))
            For Each col As String In {"SecID", "ValuationID"}
                If FnVal(row, col) = "" Then Return FnMsgReply("0", "V017", FnVal(dsEnv.Tables(0).Rows(0), "evUsrBrwLang"), col)
            Next
            Dim exists As Boolean = DataAccess.FnScalar(strUnqID, "SELECT 1 FROM LON_tSecValuation WHERE ValuationID = @v", "@v", FnVal(row, "ValuationID")) IsNot Nothing
            Return New String() {If(exists, "-1", "1"), ""}
        End Function
    End Class
End Namespace
