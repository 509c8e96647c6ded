Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>The jobs of a screen that changes an account's status through its NACH mandate; NparegularTests runs them on OM_Nparegular.</summary>
Public MustInherit Class MandateStatusTests
    Inherits ScreenTest

    Protected MustOverride Function Screen() As Object

    ''' <summary>
    ''' The default request asks to freeze account A1 (Freezed=Y) with a mandate date of 15/12/2026.
    ''' The stored account is unfrozen, so replies show whether the stored or the requested status
    ''' is returned.
    ''' </summary>
    Private Shared Function Mandate(Optional ByVal acctID As String = "A1", Optional ByVal freezed As String = "Y", Optional ByVal pk As String = "") As String()()
        Return {New String() {"Lon_tNachmandate", "BrID=001", "PrdID=P1", "AcctID=" & acctID, "Uniqueid=U100", "FreezedDt=15/12/2026"},
                New String() {"LON_tInstEnt", "BrID=001", "PrdID=P1", "AcctID=" & acctID, "Freezed=" & freezed},
                New String() {"TBLCONTROL", "OpBrid=001", "MnuId=", "PrevStatus=N", "PrevDate=01/12/2026"}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Private Function Run(ByVal env As String, Optional ByVal tables()() As String = Nothing) As String()
        ' Every request is sent with evJobRole=CLERK ahead of the test's own environment values.
        Dim xml As String = Req("evJobRole=CLERK;" & env, If(tables, Mandate()))
        If env.Contains("evOprtnTag=D") Then Return Screen().FnDeleteFrmDB(xml, False)
        ' Routing tests the test's own environment text. Any C, such as MC or M02, or any =A or =R
        ' goes to FnSetToDB. So evOprtnTag=MC;evMnuId=M02 saves, while M, U, V and H fetch.
        Return If(env.Contains("C") OrElse env.Contains("=A") OrElse env.Contains("=R"), Screen().FnSetToDB(xml, "N"), Screen().FnFetchFrmDB(xml, False))
    End Function

    Protected Sub New()
        Sql("INSERT INTO SAM_tBrMst VALUES ('001', 'Main')")
        Sql("INSERT INTO LON_tPrdMst VALUES ('P1', 'Gold loan')")
        ' Each test starts with A1 unfrozen and SendToEdit N, and with mandate U100 for it. No
        ' mandate exists for A9.
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, Freezed, FreezedDt, SendToEdit) VALUES ('001', 'P1', 'A1', 'N', '', 'N')")
        Sql("INSERT INTO Lon_tNachmandate VALUES ('U100', '001', 'P1', 'A1')")
    End Sub

    <Fact>
    Public Sub InitPageTakesBranch()
        ' BrID follows evBrId, whatever the request's tables hold.
        Assert.Equal("042", Field(Screen().FnInitPage(Req("evBrId=042", Mandate("")), False)(1), "BrID"))
    End Sub

    <Fact>
    Public Sub ModifyFetchShowsMandateWithAccountStatus()
        Dim r = Run("evOprtnTag=M")
        Assert.Equal("-1", r(0))
        ' The reply pairs the mandate with the stored Freezed N, not the requested Y.
        Assert.Contains("<Uniqueid>U100</Uniqueid><Freezed>N</Freezed>", r(1))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuFreezesAccountWithScreenDate()
        ' On menu M02 the change applies at once: P001, and the account is frozen with the
        ' 15/12/2026 from the mandate table.
        Dim r = Run("evOprtnTag=MC;evMnuId=M02")
        Assert.Equal("P001", Codes(r(1)))
        Assert.Equal("Y|15/12/2026", Sql("SELECT Freezed || '|' || FreezedDt FROM LON_tInstEnt"))
    End Sub

    <Fact>
    Public Sub ApproveWritesQueuedChangeAndHistoryShowsIt()
        ' Without a menu the change is only queued. The account stays unfrozen and is flagged
        ' SendToEdit Y.
        Run("evOprtnTag=MC")
        Assert.Equal("N|Y", Sql("SELECT Freezed || '|' || SendToEdit FROM LON_tInstEnt"))
        ' A blank Freezed with key 1 shows the queued Y. Approval by U2 writes it, clears
        ' SendToEdit, and the history entry keeps the freeze date.
        Assert.Equal("Y", Field(Run("evOprtnTag=U", Mandate(freezed:="", pk:="1"))(1), "Freezed"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2")(1)))
        Assert.Equal("Y|N", Sql("SELECT Freezed || '|' || SendToEdit FROM LON_tInstEnt"))
        Assert.Equal("15/12/2026", Field(Run("evOprtnTag=H", Mandate(pk:="1"))(1), "FreezedDt"))
    End Sub

    <Fact>
    Public Sub MakerApprovingOwnChangeAnswersFailureStatus()
        Run("evOprtnTag=MC")
        ' Without evUsrId the maker approves the change, which answers 0 with V040.
        Dim r = Run("evOprtnTag=A")
        Assert.Equal("0", r(0))
        Assert.Equal("V040", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub RejectAndDeleteEndTheQueuedChange()
        Run("evOprtnTag=MC")
        ' Rejection sets SendToEdit R. A new change can then be queued, and deleting it returns
        ' SendToEdit to N with no pending entry left.
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2")(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tInstEnt"))
        Run("evOprtnTag=MC")
        Assert.Equal("P002", Codes(Run("evOprtnTag=D")(1)))
        Assert.Equal("N|0", Sql("SELECT SendToEdit || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth WHERE Status = 'P') FROM LON_tInstEnt"))
    End Sub

    <Fact>
    Public Sub ViewShowsStoredStatus()
        ' The view reports the stored N, though the request asks for Y.
        Assert.Equal("N", Field(Run("evOprtnTag=V")(1), "Freezed"))
    End Sub

    <Fact>
    Public Sub FreezingPutsBusinessDateInMandate()
        ' Clicking the freeze box takes the business date 20/12/2026 from the environment over the
        ' request's 15/12/2026.
        Dim r = Screen().FnCallFrmUIEvent(Req("evBusnsDt=20/12/2026", Mandate()), "CHKFreezed", "Click", False)
        Assert.Equal("20/12/2026", Field(r(1), "FreezedDt"))
    End Sub

    <Fact>
    Public Sub ListItemsGiveProducts()
        Assert.Contains("<ItemCode>P1</ItemCode>", Screen().FnRtnListItem("LoanProduct", Req("", Mandate())))
    End Sub

    <Fact>
    Public Sub AccountWithoutMandateIsRefusedWithV023()
        Dim r = Run("evOprtnTag=MC;evMnuId=M02", Mandate("A9"))
        Assert.Equal("V023", Codes(r(1)))
        Assert.Equal("N", Sql("SELECT Freezed FROM LON_tInstEnt"))
    End Sub

    <Fact>
    Public Sub RefusedChangeAnswersFailureStatus()
        Assert.Equal("0", Run("evOprtnTag=MC;evMnuId=M02", Mandate("A9"))(0))
    End Sub

    <Fact>
    Public Sub DeleteOfUnknownAccountAnswersFailureStatus()
        ' Deleting for an account without a mandate answers 0.
        Assert.Equal("0", Run("evOprtnTag=D", Mandate("A9"))(0))
    End Sub
End Class

Public Class NachAccStatusTests
    Inherits MandateStatusTests

    Protected Overrides Function Screen() As Object
        ' All the MandateStatusTests jobs run here on OM_NachAccStatus.
        Return New OM_NachAccStatus With {.ScrXmlSchema = "NachAccStatus.xml", .ScrXmlCaption = "NachAccStatus_Caption.xml"}
    End Function
End Class
