Imports Xunit

''' <summary>
''' The suit, SARFAESI, provision, ERT, AMC, settlement, document and payout screens, which work on
''' a loan account: a request run by its operation tag, and
''' the jobs they handle alike (opening, list items).
''' </summary>
Public MustInherit Class LoanScreenTest
    Inherits ScreenTest

    Protected MustOverride Function Screen() As Object

    ''' <summary>The tables of a sample request.</summary>
    Protected MustOverride Function Sample() As String()()

    ''' <summary>Environment values every request of the screen carries.</summary>
    Protected Overridable ReadOnly Property EnvPrefix As String = ""

    ''' <summary>The AllowOverride that FnSetToDB takes.</summary>
    Protected Overridable ReadOnly Property SetArg As Object = False

    Protected Function Run(ByVal env As String, ByVal tables()() As String) As String()
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req(EnvPrefix & env, tables)
        Select Case tag
            Case "D" : Return Screen().FnDeleteFrmDB(xml)
            Case "N", "M", "U", "V", "H", "G" : Return Screen().FnFetchFrmDB(xml)
            Case Else : Return Screen().FnSetToDB(xml, SetArg)
        End Select
    End Function

    <Fact>
    Public Sub InitPageTakesOperatingBranch()
        Assert.Equal("042", Field(Screen().FnInitPage(Req("evBrId=042", Sample()))(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub ListItemsComeFromTheListQuery()
        Sql("INSERT INTO LON_tSectorType (SectorCode, SectorName, Approved) VALUES ('1', 'Agriculture', 'Y')")
        Assert.Equal("Agriculture", Field(Screen().FnRtnListItem("SectorType", Req("", Sample())), "ItemDesc"))
    End Sub
End Class
