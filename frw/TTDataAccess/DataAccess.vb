Imports Microsoft.Data.Sqlite

Namespace TTDataAccess.FRW.TTDataAccess
    ''' <summary>
    ''' Keeps the open connection and transaction of each unique key and runs SQL on them. A call
    ''' whose key has no open connection runs on a connection of its own, opened and closed for it.
    ''' A connection that opens applies the shipped sql\*.sql files where the database lacks them.
    ''' </summary>
    Public Class DataAccess
        Private Shared ReadOnly Conns As New Dictionary(Of String, SqliteConnection)
        Private Shared ReadOnly Txns As New Dictionary(Of String, SqliteTransaction)

        ''' <summary>The shipped sql\*.sql files in name order, as one script.</summary>
        Private Shared ReadOnly Script As New Lazy(Of String)(
            Function()
                Dim dir As String = Path.Combine(AppContext.BaseDirectory, "sql")
                If Not Directory.Exists(dir) Then Return ""
                Dim files() As String = Directory.GetFiles(dir, "*.sql")
                Array.Sort(files, StringComparer.Ordinal)
                Return String.Join(vbLf, files.Select(Function(f) File.ReadAllText(f)))
            End Function)

        Private Shared ReadOnly Checksum As New Lazy(Of Long)(
            Function()
                Dim sum As Long = 17
                For Each c As Char In Script.Value
                    sum = (sum * 31 + AscW(c)) And &H7FFFFFFL
                Next
                Return sum
            End Function)

        ''' <summary>
        ''' Opens a connection. A database whose user_version is not the script's checksum has not
        ''' had this script yet: the script runs, creating what is missing, and the checksum is kept.
        ''' </summary>
        Public Shared Function FnOpen(ByVal cnStr As String) As SqliteConnection
            Dim cn As New SqliteConnection(cnStr)
            cn.Open()
            Using cmd As New SqliteCommand("PRAGMA user_version", cn)
                If CLng(cmd.ExecuteScalar()) = Checksum.Value Then Return cn
                cmd.CommandText = "BEGIN;" & vbLf & Script.Value & ";" & vbLf & "PRAGMA user_version = " & Checksum.Value & "; COMMIT;"
                cmd.ExecuteNonQuery()
            End Using
            Return cn
        End Function

        Friend Shared Function FnConnection(ByVal key As String) As SqliteConnection
            Return FnGet(Conns, key)
        End Function

        Friend Shared Sub FnSetConnection(ByVal key As String, ByVal cn As SqliteConnection)
            FnSet(Conns, key, cn)
        End Sub

        Friend Shared Function FnTransaction(ByVal key As String) As SqliteTransaction
            Return FnGet(Txns, key)
        End Function

        Friend Shared Sub FnSetTransaction(ByVal key As String, ByVal tx As SqliteTransaction)
            FnSet(Txns, key, tx)
        End Sub

        Private Shared Function FnGet(Of T As Class)(ByVal d As Dictionary(Of String, T), ByVal key As String) As T
            SyncLock d
                Dim v As T = Nothing
                d.TryGetValue(If(key, ""), v)
                Return v
            End SyncLock
        End Function

        ''' <summary>Keeps v under the key, or forgets the key where v is Nothing.</summary>
        Private Shared Sub FnSet(Of T As Class)(ByVal d As Dictionary(Of String, T), ByVal key As String, ByVal v As T)
            SyncLock d
                If v Is Nothing Then d.Remove(If(key, "")) Else d(If(key, "")) = v
            End SyncLock
        End Sub

        ''' <summary>Runs work on the key's connection and transaction, or on one of its own.</summary>
        Private Shared Function FnRun(Of T)(ByVal key As String, ByVal sql As String, ByVal prms() As Object, ByVal work As Func(Of SqliteCommand, T)) As T
            Dim cn As SqliteConnection = FnConnection(key)
            Dim own As Boolean = cn Is Nothing
            If own Then cn = FnOpen(WELNONOFRW.FRW.CBS_Config.CBS_Config.GetCnStr())
            Try
                Using cmd As New SqliteCommand(sql, cn, If(own, Nothing, FnTransaction(key)))
                    For i As Integer = 0 To prms.Length - 2 Step 2
                        Dim v As Object = prms(i + 1)
                        cmd.Parameters.AddWithValue(CStr(prms(i)), If(v Is Nothing, DBNull.Value, v))
                    Next
                    Return work(cmd)
                End Using
            Finally
                If own Then cn.Dispose()
            End Try
        End Function

        ''' <summary>Rows of a query as a DataSet with one table of that name; every value is text.</summary>
        Public Shared Function FnGetDataSet(ByVal key As String, ByVal tableName As String, ByVal sql As String, ByVal ParamArray prms() As Object) As DataSet
            Return FnRun(key, sql, prms,
                Function(cmd)
                    Dim ds As New DataSet("NewDataSet")
                    Dim dt As DataTable = ds.Tables.Add(tableName)
                    Using rd As SqliteDataReader = cmd.ExecuteReader()
                        For i As Integer = 0 To rd.FieldCount - 1
                            dt.Columns.Add(rd.GetName(i), GetType(String))
                        Next
                        While rd.Read()
                            Dim row As DataRow = dt.NewRow()
                            For i As Integer = 0 To rd.FieldCount - 1
                                If Not rd.IsDBNull(i) Then row(i) = Convert.ToString(rd.GetValue(i), Globalization.CultureInfo.InvariantCulture)
                            Next
                            dt.Rows.Add(row)
                        End While
                    End Using
                    Return ds
                End Function)
        End Function

        ''' <summary>Runs a statement and returns the number of rows it changed.</summary>
        Public Shared Function FnExecute(ByVal key As String, ByVal sql As String, ByVal ParamArray prms() As Object) As Integer
            Return FnRun(key, sql, prms, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        ''' <summary>The first value of a query as text, or Nothing when it has no row.</summary>
        Public Shared Function FnScalar(ByVal key As String, ByVal sql As String, ByVal ParamArray prms() As Object) As String
            Return FnRun(key, sql, prms,
                Function(cmd)
                    Dim v As Object = cmd.ExecuteScalar()
                    Return If(v Is Nothing OrElse v Is DBNull.Value, Nothing, Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                End Function)
        End Function
    End Class
End Namespace
