Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.WELNONOGEN

Namespace DAL_WELNONO
    ''' <summary>What every loans screen asks of the system: record status, list items, the connection string.</summary>
    Public Class clsWELNONO
        Private strConn As String = GetCnStr()

        Public Sub FuncInitComp()
            strConn = GetCnStr()
        End Sub

        Public Function GetCnStr() As String
            Return WELNONOFRW.FRW.CBS_Config.CBS_Config.GetCnStr()
        End Function

        ''' <summary>
        ''' Sets evRecModifiedStatus, evModifiedBy and evModifiedDate from the record's pending entry
        ''' in the unauthorised queue: "Y" with its maker and time, or "N" and blanks when none is
        ''' pending; True when one is. The queue tells this whether the record was read from its table or from the
        ''' queue, so the flags that callers add are not needed.
        ''' </summary>
        Public Function FnReturnRecStatusEnt(ByVal strUnqID As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByRef ColnEntVar() As Collection, ByVal strMode As String, ByVal strBrID As String, Optional ByVal strFrmMain As String = "N", Optional ByVal strFrmDraft As String = "N") As Boolean
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT CrtdBy, CrtdDt FROM FRW_tUnAuth WHERE MnuID = @m AND ScrMVal = @k AND Status = 'P' ORDER BY PkID DESC LIMIT 1",
                "@m", strMnuID, "@k", strScrMVal)
            Dim gen As New clsWELNONOGEN
            Dim row As DataRow = If(ds.Tables(0).Rows.Count > 0, ds.Tables(0).Rows(0), Nothing)
            gen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", If(row Is Nothing, "N", "Y"))
            gen.FnChngEntColValues(ColnEntVar, "evModifiedBy", FnVal(row, "CrtdBy"))
            gen.FnChngEntColValues(ColnEntVar, "evModifiedDate", FnVal(row, "CrtdDt"))
            Return row IsNot Nothing
        End Function

        ''' <summary>
        ''' The items of a drop-down list: the rows of the query that LON_tListQuery holds for the
        ''' purpose, run with the parameters named in colNames and valued in colValues.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal colValues As Object = Nothing, Optional ByVal colNames As Object = Nothing) As DataSet
            Dim sql As String = DataAccess.FnScalar(strUnqID, "SELECT SqlText FROM LON_tListQuery WHERE Purpose = @p", "@p", strPurpose)
            If sql Is Nothing Then Return New DataSet("NewDataSet")
            Dim prms As New List(Of Object)
            If TypeOf colNames Is Collection AndAlso TypeOf colValues Is Collection Then
                For i As Integer = 1 To CType(colNames, Collection).Count
                    Dim name As String = CStr(colNames(i))
                    prms.Add(If(name.StartsWith("@"), name, "@" & name))
                    prms.Add(colValues(i))
                Next
            End If
            Return DataAccess.FnGetDataSet(strUnqID, "ListItem", sql, prms.ToArray())
        End Function
    End Class
End Namespace
