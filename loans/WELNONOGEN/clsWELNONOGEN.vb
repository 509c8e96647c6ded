Namespace WELNONOGEN
    ''' <summary>Reads and changes the environment entries (Collections with NAME and INNERTEXT) of a screen.</summary>
    Public Class clsWELNONOGEN
        ''' <summary>The text of the entry of that name, matched in any case; "" when there is none.</summary>
        Public Function FnRtnEntColValue(ByVal ColnEntVar() As Collection, ByVal strName As String) As String
            If ColnEntVar Is Nothing Then Return ""
            For Each c As Collection In ColnEntVar
                If String.Equals(CStr(c("NAME")), strName, StringComparison.OrdinalIgnoreCase) Then Return Convert.ToString(c("INNERTEXT"))
            Next
            Return ""
        End Function

        ''' <summary>Sets the text of every entry of that name, matched in any case, adding the entry where there is none.</summary>
        Public Sub FnChngEntColValues(ByRef ColnEntVar() As Collection, ByVal strName As String, ByVal objValue As Object)
            Dim text As String = If(objValue Is Nothing OrElse objValue Is DBNull.Value, "", Convert.ToString(objValue))
            Dim found As Boolean = False
            If ColnEntVar Is Nothing Then ColnEntVar = New Collection() {}
            For Each c As Collection In ColnEntVar
                If String.Equals(CStr(c("NAME")), strName, StringComparison.OrdinalIgnoreCase) Then
                    c.Remove("INNERTEXT")
                    c.Add(text, "INNERTEXT")
                    found = True
                End If
            Next
            If Not found Then
                Dim c As New Collection
                c.Add(strName, "NAME")
                c.Add(text, "INNERTEXT")
                ReDim Preserve ColnEntVar(ColnEntVar.Length)
                ColnEntVar(ColnEntVar.Length - 1) = c
            End If
        End Sub
    End Class
End Namespace
