Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace WELNONOFRW.FRW.TTSeqCreator
    ''' <summary>Numbers issued in sequence per purpose (and branch); a result is a row with the column Value.</summary>
    Public Class DAComCon_SeqCreator
        Inherits DAComCon

        Private Function FnLast(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As Long
            Dim v As String = DataAccess.FnScalar(strUnqID, "SELECT LastValue FROM FRW_tSequence WHERE Purpose = @p AND BrID = @b", "@p", strPurpose, "@b", If(strBrID, ""))
            Return If(v Is Nothing, 0L, CLng(v))
        End Function

        Private Function FnValue(ByVal value As Long, Optional ByVal changed As String = Nothing) As String
            Dim ds As New DataSet("NewDataSet")
            ds.Tables.Add("Table").Columns.Add("Value", GetType(String))
            ds.Tables(0).Rows.Add(value.ToString())
            If changed IsNot Nothing Then ds.Tables(0).Columns.Add("Changed", GetType(String), "'" & changed & "'")
            Return New StrManip().FnDSToXML(ds)
        End Function

        ''' <summary>The next value, without issuing it.</summary>
        Public Function GetNextValue(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
            Return FnValue(FnLast(strUnqID, strPurpose, strBrID) + 1)
        End Function

        ''' <summary>
        ''' Issues strCurVal, or the next value where another caller has issued strCurVal already,
        ''' and returns the value issued (Changed "1" when it is not strCurVal).
        ''' </summary>
        Public Function SetNextValue(ByVal strUnqID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strFormat As String = "", Optional ByVal strBrID As String = "") As String
            Dim issued As Long = Math.Max(CLng(Val(strCurVal)), FnLast(strUnqID, strPurpose, strBrID) + 1)
            DataAccess.FnExecute(strUnqID, "INSERT INTO FRW_tSequence (Purpose, BrID, LastValue) VALUES (@p, @b, @v) ON CONFLICT (Purpose, BrID) DO UPDATE SET LastValue = @v",
                "@p", strPurpose, "@b", If(strBrID, ""), "@v", issued)
            Return FnValue(issued, If(issued = CLng(Val(strCurVal)), "0", "1"))
        End Function
    End Class
End Namespace
