''' <summary>What the tests of the account screens share: a request sent by its operation tag to the screen's fetch, save or delete, and a row built from defaults.</summary>
Public MustInherit Class AcctScreenTest
    Inherits ScreenTest

    ''' <summary>A new instance of the screen's OM class, its schema and caption set.</summary>
    Protected MustOverride Function Screen() As Object

    ''' <summary>Sends the request to FnDeleteFrmDB (D), FnFetchFrmDB (N, M, U, V, H, G) or FnSetToDB; evLogTime is added.</summary>
    Protected Function Run(ByVal env As String, ByVal tables()() As String) As String()
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req(env & ";evLogTime=", tables)
        If tag = "D" Then Return Screen().FnDeleteFrmDB(xml)
        Return If("NMUVHG".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml), Screen().FnSetToDB(xml))
    End Function

    ''' <summary>The values of defaults ("Col=Value;...") with those of vals in their place.</summary>
    Protected Shared Function Values(ByVal defaults As String, ByVal vals() As String) As Dictionary(Of String, String)
        Dim row As New Dictionary(Of String, String)
        For Each kv As String In defaults.Split(";"c).Concat(vals)
            Dim p() As String = kv.Split("="c, 2)
            row(p(0)) = p(1)
        Next
        Return row
    End Function
End Class
