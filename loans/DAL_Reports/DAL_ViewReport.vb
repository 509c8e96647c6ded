Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Reports
    ''' <summary>The parameters of a report (LON_tRptParam), each read from a column of the screen data (section D) or from its environment (H).</summary>
    Public Class DAL_ViewReport
        ''' <summary>The report's parameters in their order: ParameterName, ParamTblName, ParameterField, ParamSection; "0" with V023 when it has none.</summary>
        Public Function FnGetParamByOrder(ByVal strUnqID As String, ByVal strRptCode As String) As String()
            Return FnRowsReply(DataAccess.FnGetDataSet(strUnqID, "Table", "SELECT ParameterName, ParamTblName, ParameterField, ParamSection FROM LON_tRptParam WHERE RptCode = @r ORDER BY ParamOrder",
                "@r", strRptCode), "")
        End Function
    End Class
End Namespace
