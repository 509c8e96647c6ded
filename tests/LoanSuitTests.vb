Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Every test of LoanSuitTests also runs on the SARFAESI screen, because LoanSarfaesiTests inherits
''' this class and overrides only Screen.
''' </summary>
Public Class LoanSuitTests
    Inherits AcctEntryTest

    ''' <summary>The screen under test; the SARFAESI screen's tests run these same jobs through OM_LoanSarfaesi.</summary>
    Protected Overrides Function Screen() As Object
        Return New OM_LoanSuit With {.ScrXmlSchema = "LON_tSuit.xml", .ScrXmlCaption = "LON_tInstEnt_Caption.xml"}
    End Function

    ''' <summary>
    ''' Builds one request of three tables: the account row, the control fields with the suit number
    ''' and TTNO2, and the pending key. An empty pk sends a fresh entry rather than one waiting in
    ''' the queue.
    ''' </summary>
    Private Shared Function Suit(Optional ByVal acct As String = "A1", Optional ByVal suitNo As String = "OS-1", Optional ByVal pk As String = "") As String()()
        ' TTNO2=3 is the value that ApproveWritesSuitAndHistory later finds in the NOofBidders2
        ' column. Blank follows the two set fields, so the request carries every other TBLCONTROL
        ' field of LON_tSuit.xml as well.
        Return {New String() {"LON_tInstEnt", "BrID=001", "PrdID=P1", "AcctID=" & acct, "AssetCode=", "SecAmtChk=N"},
                New String() {"TBLCONTROL", "TXTSuitno=" & suitNo, "TTNO2=3"}.Concat(Blank).ToArray(), New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    ''' <summary>The other fields of the screen's TBLCONTROL, blank, as the front end sends them.</summary>
    Private Shared ReadOnly Blank As String() = XDocument.Load(Path.Combine(AppContext.BaseDirectory, "Screens", "LON_tSuit.xml")).Root.Element("TBLCONTROL").Elements().
        Select(Function(e) e.Name.LocalName).Where(Function(n) n <> "TXTSuitno" AndAlso n <> "TTNO2").Select(Function(n) n & "=").ToArray()

    ''' <summary>
    ''' A Nothing value keeps the suit number at OS-1, so the inherited jobs that pass no value
    ''' still send a complete suit.
    ''' </summary>
    Protected Overrides Function Entry(ByVal acct As String, ByVal pk As String, Optional ByVal value As String = Nothing) As String()()
        Return Suit(acct, If(value, "OS-1"), pk)
    End Function

    Protected Overrides ReadOnly Property EntryTable As String = "LON_tSuitDetl"

    Protected Overrides ReadOnly Property ValueField As String = "TXTSuitno"

    Protected Overrides ReadOnly Property HistField As String
        Get
            Return "SuitNo"
        End Get
    End Property

    Private Sub Approved(Optional ByVal suitNo As String = "OS-1")
        ' Runs the inherited Approve on a suit for account A1. Afterwards one approved suit OS-1
        ' exists, made by U1.
        Approve(Suit(suitNo:=suitNo))
    End Sub

    <Fact>
    Public Sub NewChecksTheAccount()
        Assert.Equal("-1", Run("evOprtnTag=N", Suit())(0))
    End Sub

    <Fact>
    Public Sub NewForUnknownAccountGivesV023()
        Dim r = Run("evOprtnTag=N", Suit("ZZ"))
        Assert.Equal("1", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CreateIsQueuedAndPendingEntryFetched()
        ' On a create without a menu, the entry is queued with P006 and nothing reaches
        ' LON_tSuitDetl yet.
        Dim r = Run("evOprtnTag=NC", Suit())
        Assert.Equal("-1", r(0))
        Assert.Equal("P006", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tSuitDetl"))
        ' The suit number is left blank and the key is 1, so the OS-1 that comes back must be read
        ' from the waiting entry, not echoed from the request.
        Dim u = Run("evOprtnTag=U", Suit(suitNo:="", pk:="1"))
        Assert.Equal("OS-1", Field(u(1), "TXTSuitno"))
        Assert.Equal("Y", Field(u(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub ApproveWritesSuitAndHistory()
        Approved()
        Assert.Equal("OS-1", Sql("SELECT SuitNo FROM LON_tSuitDetl WHERE AcctID = 'A1'"))
        Assert.Equal("3", Sql("SELECT NOofBidders2 FROM LON_tSuitDetl"))
        Assert.Equal("U1", Sql("SELECT MkrID FROM LON_tSuitDetl"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tSuitDetl_H"))
    End Sub

    <Fact>
    Public Sub ModifyLoadsSuitAndChangeWaitsForApproval()
        Approved()
        ' The blank suit number makes the reply's OS-1 and TTNO2 of 3 come from the stored suit.
        Dim m = Run("evOprtnTag=M", Suit(suitNo:=""))
        Assert.Equal("OS-1", Field(m(1), "TXTSuitno"))
        Assert.Equal("3", Field(m(1), "TTNO2"))
        ' The change to OS-2 is accepted with -1. It is then approved by U2 with a request still
        ' saying OS-1, yet OS-2 is stored, so approval writes the queued change and not the
        ' approver's request.
        Assert.Equal("-1", Run("evOprtnTag=MC", Suit(suitNo:="OS-2"))(0))
        Run("evOprtnTag=A;evUsrId=U2", Suit())
        Assert.Equal("OS-2", Sql("SELECT SuitNo FROM LON_tSuitDetl"))
    End Sub

    <Fact>
    Public Sub ChangeOfUnknownAccountGivesV023()
        Dim r = Run("evOprtnTag=MC", Suit("ZZ"))
        Assert.Equal("0", r(0))
        Assert.Equal("V023", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ModifyWithoutSuitGivesV017()
        ' No approved suit exists here, so the modify fetch finds nothing to load.
        Assert.Equal("V017", Codes(Run("evOprtnTag=M", Suit())(1)))
    End Sub

    <Fact>
    Public Sub ViewShowsSuit()
        Approved()
        ' The view sends a blank suit number and expects the stored OS-1 back.
        Dim v = Run("evOprtnTag=V", Suit(suitNo:=""))
        Assert.Equal("-1", v(0))
        Assert.Equal("OS-1", Field(v(1), "TXTSuitno"))
    End Sub

End Class
