Imports TTDataAccess.FRW.TTDataAccess

Namespace OM_Reports
    ''' <summary>
    ''' Prints a report: runs the query kept for the report code in LON_tReport with the caller's
    ''' parameters and writes the rows it gives to a comma-separated text file (a header line of
    ''' column names, then a line a row).
    ''' </summary>
    Public Class Report
        ''' <summary>
        ''' Writes the report strRptCode and returns the file's full path. Each entry of strParams is
        ''' "Name=value", or a bare name whose value is the entry of the same place in strParamValues;
        ''' the query reads it as @Name. The file goes to strOutDir, or to the temporary folder when it
        ''' is Nothing or empty. An unknown report code throws.
        ''' </summary>
        Public Function ViewReport(ByVal strUnqID As String, ByVal strRptCode As String, ByVal strUsrID As String, ByVal strParams() As String,
                                   ByVal strParamValues() As String, ByVal strOutDir As String) As String
            Dim strSql As String = DataAccess.FnScalar(strUnqID, "SELECT RptSql FROM LON_tReport WHERE RptCode = @r", "@r", strRptCode)
            If strSql Is Nothing Then Throw New ArgumentException("No report " & strRptCode)
            Dim prms As New List(Of Object)
            For i As Integer = 0 To If(strParams Is Nothing, -1, strParams.Length - 1)
                Dim p() As String = strParams(i).Split("="c, 2)
                Dim v As String = If(p.Length = 2, p(1), If(strParamValues IsNot Nothing AndAlso i < strParamValues.Length, strParamValues(i), ""))
                prms.Add("@" & p(0).Trim())
                prms.Add(v)
            Next
            Dim dt As DataTable = DataAccess.FnGetDataSet(strUnqID, strRptCode, strSql, prms.ToArray()).Tables(0)
            Dim sb As New Text.StringBuilder
            sb.AppendLine(String.Join(",", dt.Columns.Cast(Of DataColumn).Select(Function(c) FnCsv(c.ColumnName))))
            For Each row As DataRow In dt.Rows
                sb.AppendLine(String.Join(",", row.ItemArray.Select(Function(v) FnCsv(If(IsDBNull(v), "", CStr(v))))))
            Next
            Dim dir As String = If(String.IsNullOrEmpty(strOutDir), Path.GetTempPath(), strOutDir)
            Dim strFile As String = Path.Combine(dir, String.Format("{0}_{1}_{2:yyyyMMddHHmmssfff}.csv", strRptCode, strUsrID, DateTime.Now))
            File.WriteAllText(strFile, sb.ToString())
            Return strFile
        End Function

        ''' <summary>A CSV field: quoted, with its quotes doubled, when it holds a comma, quote or line break.</summary>
        Private Shared Function FnCsv(ByVal s As String) As String
            If s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return s
            Return """" & s.Replace("""", """""") & """"
        End Function
    End Class
End Namespace
