Imports TTDataAccess.FRW.TTDataAccess
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh SQLite database in a temporary folder for each test, and the screen XML that the
''' front end sends.
''' </summary>
Public MustInherit Class ScreenTest
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "welnono-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(dir)
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Environment.SetEnvironmentVariable("WELNONO_DB", "Data Source=" & Path.Combine(dir, "t.db") & ";Pooling=False")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("WELNONO_DB", Nothing)
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>A request: environment values by name, then each table as name and its row's values ("Col=Value").</summary>
    Protected Shared Function Req(ByVal env As String, ByVal ParamArray tables()() As String) As String
        Dim e As New Dictionary(Of String, String) From {{"evUsrId", "U1"}, {"evScrId", "LS01"}, {"evMnuId", "M01"}, {"evOprtnTag", "N"},
            {"evDateTime", "2026-12-15 10:00:00"}, {"evBusnsDt", "15/12/2026"}, {"evBrId", "001"}, {"evUsrBrwLang", "EN"},
            {"evTASKNAME", ""}, {"evRecModifiedStatus", ""}, {"evModifiedBy", ""}, {"evModifiedDate", ""}}
        For Each kv As String In env.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim p() As String = kv.Split("="c, 2)
            e(p(0)) = p(1)
        Next
        Dim sb As New Text.StringBuilder("<SCREEN><ENVVAR>")
        For Each kv In e
            sb.Append($"<{kv.Key}>{Security.SecurityElement.Escape(kv.Value)}</{kv.Key}>")
        Next
        sb.Append("</ENVVAR><DATA>")
        For Each t() As String In tables
            sb.Append("<" & t(0) & ">")
            For Each cell As String In t.Skip(1)
                Dim p() As String = cell.Split("="c, 2)
                sb.Append($"<{p(0)}>{Security.SecurityElement.Escape(p(1))}</{p(0)}>")
            Next
            sb.Append("</" & t(0) & ">")
        Next
        sb.Append("</DATA><ERRMSG></ERRMSG></SCREEN>")
        Return sb.ToString()
    End Function

    ''' <summary>The text of the first element of that name in a screen XML ("" when it is empty).</summary>
    Protected Shared Function Field(ByVal xml As String, ByVal name As String) As String
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Return doc.GetElementsByTagName(name)(0)?.InnerText
    End Function

    ''' <summary>The codes of the messages in a screen XML, joined by ",".</summary>
    Protected Shared Function Codes(ByVal xml As String) As String
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Return String.Join(",", doc.SelectNodes("//ERRMSG/MSG/CODE").Cast(Of XmlNode).Select(Function(n) n.InnerText))
    End Function

    Protected Shared Function Sql(ByVal query As String, ByVal ParamArray prms() As Object) As String
        Return DataAccess.FnScalar(Nothing, query, prms)
    End Function
End Class
