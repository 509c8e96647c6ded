Namespace DAL_Reports
    ''' <summary>The report data layer that the claim screens create; they call no member of it.</summary>
    Public Class DAL_Report
    End Class
End Namespace
