''' <summary>
''' What the tests of the master screens share: a screen object made by the subclass, and a run
''' that sends a fetch tag (N, M, U, V, H, G) to FnFetchFrmDB, D to FnDeleteFrmDB and the others to
''' FnSetToDB.
''' </summary>
Public MustInherit Class MasterTest
    Inherits ScreenTest

    ''' <summary>A new screen object with its schema and caption files set.</summary>
    Protected MustOverride Function Screen() As Object

    Protected Function Run(ByVal env As String, ByVal tables()() As String) As String()
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req(env, tables)
        If tag = "D" Then Return Screen().FnDeleteFrmDB(xml)
        Return If(tag.Length = 1 AndAlso "NMUVHG".Contains(tag), Screen().FnFetchFrmDB(xml), Screen().FnSetToDB(xml, False))
    End Function
End Class
