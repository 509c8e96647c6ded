Namespace WELNONOFRW.FRW.CBS_Config
    Public Class CBS_Config
        ''' <summary>The connection string: the WELNONO_DB setting, else a welnono.db file in the working folder.</summary>
        Public Shared Function GetCnStr() As String
            Dim s As String = Environment.GetEnvironmentVariable("WELNONO_DB")
            Return If(String.IsNullOrEmpty(s), "Data Source=welnono.db", s)
        End Function
    End Class
End Namespace
