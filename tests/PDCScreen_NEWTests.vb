Imports WELNONO.OM_LOANS
Imports Xunit

Public Class PDCScreen_NEWTests
    Inherits ScreenTest

    ''' <summary>
    ''' This is the default grid, naming accounts 77 and 78 of company C1. It carries no amounts, so
    ''' cheque amounts come from the link table.
    ''' </summary>
    Private Const TwoAccts As String = "<NewDataSet><ITEMDET CMPID=""C1"" AcctID=""77"" AcctName=""Asha"" PRDID=""HL"" CMPNAME=""Acme"" />" &
        "<ITEMDET CMPID=""C1"" AcctID=""78"" AcctName=""Ravi"" PRDID=""HL"" CMPNAME=""Acme"" /></NewDataSet>"

    Private Shared Function Screen() As OM_PDCScreen_NEW
        Return New OM_PDCScreen_NEW With {.ScrXmlSchema = "SAM_tPDCScreen_NEW.xml", .ScrXmlCaption = "SAM_tPDC_Caption.xml"}
    End Function

    ''' <summary>
    ''' Index 5 of the first array is DraweeBank. The BRS_tinstracctlink table holds account 79,
    ''' Mala, for the AcctID onchange test. Instr("") sends an empty grid to fetches that build
    ''' their own grid.
    ''' </summary>
    Private Shared Function Instr(Optional ByVal grid As String = TwoAccts, Optional ByVal pk As String = "", Optional ByVal instrno As String = "500100") As String()()
        Return {New String() {"TBLCONTROL", "BrID=001", "Instrno=" & instrno, "ProcessDt=15/12/2026", "CMPID=C1", "DraweeBank=City Bank", "ChequeType=E",
                              "FromChqDt=01/12/2026", "ToChqDt=31/12/2026", "DataGrid1=" & grid, "AssetCode="},
                New String() {"BRS_tBillsReceivDet", "BRSPrdId=CL", "BRSAcctId=900", "TotalChequeAmount=7000", "ToChequeNo=2"},
                New String() {"BRS_tinstracctlink", "BRID_BRS_tInstrAcctLink=C1", "AcctID=79", "DAcctID=Mala", "PRDID=HL", "DCMPID1=Acme"},
                New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}, New String() {"TBLOMTASK"}}
    End Function

    Private Shared Function Run(ByVal env As String, ByVal tables()() As String) As String()
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req("evLogTime=10:00;" & env, tables)
        Return If("NMUVHG".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml), Screen().FnSetToDB(xml))
    End Function

    ''' <summary>Accounts 77 and 78 linked to company C1, and their cheques waiting for approval.</summary>
    Private Shared Sub Queued()
        ' Links accounts 77 and 78 to C1 with amounts 4000 and 3000, then queues the change with
        ' the default grid.
        Sql("INSERT INTO BRS_tInstrAcctLink VALUES ('C1', 'Acme', '001', 'HL', '77', 'Asha', 'S1', '4000'), ('C1', 'Acme', '001', 'HL', '78', 'Ravi', 'S2', '3000')")
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC", Instr())(1)))
    End Sub

    ''' <summary>A pending entry of the instrument in the queue, as an earlier screen of the menu made it.</summary>
    Private Shared Sub Pending()
        ' Adds the queue row that approve and reject act on, because the MC in Queued alone leaves
        ' nothing for reject to find. ScrMVal joins BrID, Instrno, ProcessDt and CMPID with '|',
        ' and CrtdBy U1 differs from the approver U2.
        Sql("INSERT INTO FRW_tUnAuth (MnuID, ScrMVal, BrID, ScrXml, CrtdBy, CrtdDt) VALUES ('M01', '001|500100|15/12/2026|C1', '001', @x, 'U1', '2026-12-15 09:00:00')",
            "@x", "<DATA><TBLCONTROL><BrID>001</BrID><Instrno>500100</Instrno></TBLCONTROL></DATA>")
    End Sub

    Private Shared Function Cheque(ByVal acct As String) As String
        ' Gives Approved, SendToEdit and amount of the account's cheque numbered as the
        ' instrument, or Nothing when there is no such cheque.
        Return Sql("SELECT Approved || SendToEdit || '|' || ChequeAmt FROM SAM_tPDC WHERE AcctID = @a AND ChequeNo = '500100'", "@a", acct)
    End Function

    <Fact>
    Public Sub InitPageTakesBusinessDate()
        Assert.Equal("15/12/2026", Field(Screen().FnInitPage(Req("", Instr()))(1), "ProcessDt"))
    End Sub

    <Fact>
    Public Sub NewGivesScreenBack()
        Assert.Equal("-1", Run("evOprtnTag=N", Instr())(0))
    End Sub

    <Fact>
    Public Sub ModifyListsCompanysLinkedAccounts()
        Sql("INSERT INTO BRS_tInstrAcctLink VALUES ('C1', 'Acme', '001', 'HL', '78', 'Ravi', 'S2', '3000')")
        ' Only account 78 is linked here, and the fetched grid lists it by name.
        Dim m = Run("evOprtnTag=M", Instr(""))
        Assert.Equal("-1", m(0))
        Assert.Contains("AcctName=""Ravi""", Field(m(1), "DataGrid1"))
    End Sub

    <Fact>
    Public Sub ModifyOfCompanyWithoutAccountsGivesV017()
        Assert.Equal("V017", Codes(Run("evOprtnTag=M", Instr(""))(1)))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuRecordsApprovedInstrument()
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Instr())
        Assert.Equal("P020", Codes(r(1)))
        ' Menu M02 stores the instrument already approved, keeping the request's DraweeBank.
        Assert.Equal("Y|City Bank", Sql("SELECT Approved || '|' || DraweeBank FROM SAM_tPDCInstr"))
    End Sub

    <Fact>
    Public Sub CreateKeepsBracketsOfDraweeBankAsText()
        Dim t = Instr()
        t(0)(5) = "DraweeBank=A<b>"
        Assert.Equal("P020", Codes(Run("evOprtnTag=NC;evMnuId=M02", t)(1)))
        ' The brackets reach SAM_tPDCInstr unchanged as text.
        Assert.Equal("A<b>", Sql("SELECT DraweeBank FROM SAM_tPDCInstr"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuWritesNothing()
        Run("evOprtnTag=NC", Instr())
        ' Without M02 the create writes neither the instrument nor a queue entry.
        Assert.Equal("0|0", Sql("SELECT (SELECT COUNT(*) FROM SAM_tPDCInstr) || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth)"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsRefusedWithE001()
        Dim r = Run("evOprtnTag=NC", Instr())
        Assert.Equal("0", r(0))
        ' The refusal comes back as status "0" with E001.
        Assert.Equal("E001", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ChangeGivesEachAccountAChequeWaitingForApproval()
        Queued()
        ' Each linked account gets cheque 500100, unapproved and with SendToEdit Y, at its link
        ' amount.
        Assert.Equal("NY|4000", Cheque("77"))
        Assert.Equal("NY|3000", Cheque("78"))
    End Sub

    <Fact>
    Public Sub ChangeWithoutAccountsIsRefusedWithV007()
        ' An empty NewDataSet means no accounts, so the change is refused with V007.
        Dim r = Run("evOprtnTag=MC", Instr("<NewDataSet />"))
        Assert.Equal("0", r(0))
        Assert.Contains("V007", r(1))
    End Sub

    <Fact>
    Public Sub PendingEntryIsFetchedAndApproved()
        Queued()
        Pending()
        ' U with pk 1 reads Instrno from the ScrXml stored by Pending.
        Assert.Equal("500100", Field(Run("evOprtnTag=U", Instr(pk:="1"))(1), "Instrno"))
        Dim a = Run("evOprtnTag=A;evUsrId=U2", Instr())
        ' Approval approves each account's cheque, marks the instrument approved and empties the
        ' queue.
        Assert.Equal("P003", Codes(a(1)))
        Assert.Equal("YN|3000", Cheque("78"))
        Assert.Equal("Y", Sql("SELECT Approved FROM SAM_tPDCInstr"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectMarksWaitingChequesRejected()
        Queued()
        Pending()
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Instr())(1)))
        Assert.Equal("NR|4000", Cheque("77"))
    End Sub

    <Fact>
    Public Sub RejectWithNothingPendingIsNotReportedAsDone()
        Queued()
        ' With no queue row, reject answers "0" and the cheque keeps SendToEdit Y.
        Assert.Equal("0", Run("evOprtnTag=R;evUsrId=U2", Instr())(0))
        Assert.Equal("NY|4000", Cheque("77"))
    End Sub

    <Fact>
    Public Sub ViewListsPostedBillsAndHistoryTheApprovedCheque()
        Queued()
        Pending()
        Run("evOprtnTag=A;evUsrId=U2", Instr())
        Sql("INSERT INTO BRS_tBillsReceivDet (BRDID, BrID, AcctID, ChequeNo, ChequeAmt, ToChqDt, BRSPrdId, BRSAcctId) VALUES ('1', '001', '77', '500100', '4000', '31/12/2026', 'CL', '900')")
        ' V reports the posted bill's 4000, not the 7000 in the request.
        Assert.Equal("4000", Field(Run("evOprtnTag=V", Instr(""))(1), "TotalChequeAmount"))
        Assert.Equal("500100", Field(Run("evOprtnTag=H", Instr(pk:="1"))(1), "ChequeNo"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedAndUpdated()
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Instr())(1)))
        ' G with pk 1 sends an empty grid, yet Ravi comes back from the saved draft.
        Assert.Contains("Ravi", Field(Run("evOprtnTag=G", Instr("", "1"))(1), "DataGrid1"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Instr(pk:="1", instrno:="500200"))(1)))
        Assert.Contains("500200", Sql("SELECT ScrXml FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesInstrumentAndItsOpenCheques()
        Queued()
        Run("evOprtnTag=NC;evMnuId=M02", Instr())
        ' D is called directly, since Run does not route it.
        Assert.Equal("P004", Codes(Screen().FnDeleteFrmDB(Req("evLogTime=10:00;evOprtnTag=D", Instr()))(1)))
        ' The instrument and both queued cheques are gone.
        Assert.Equal("0|0", Sql("SELECT (SELECT COUNT(*) FROM SAM_tPDCInstr) || '|' || (SELECT COUNT(*) FROM SAM_tPDC)"))
    End Sub

    <Fact>
    Public Sub ChosenAccountIsAddedToGrid()
        ' Onchange of AcctID appends account 79 from the link table, written as child elements,
        ' and keeps the rows already in the grid.
        Dim r = Screen().FnCallFrmUIEvent(Req("", Instr()), "AcctID", "onchange")
        Dim grid = Field(r(1), "DataGrid1")
        Assert.Contains("<AcctName>Mala</AcctName>", grid)
        Assert.Contains("Ravi", grid)
    End Sub

    <Fact>
    Public Sub ListItemsAreAccountsWithApprovedCheques()
        Queued()
        Pending()
        Run("evOprtnTag=A;evUsrId=U2", Instr())
        ' Account 77 is listed once the pending entry is approved and its cheque is approved.
        Assert.Equal("001|HL|77", Field(Screen().FnRtnListItem("PDCAcct", Req("", Instr())), "ItemCode"))
    End Sub
End Class
