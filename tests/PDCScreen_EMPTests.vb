Imports WELNONO.OM_LOANS
Imports Xunit

Public Class PDCScreen_EMPTests
    Inherits ScreenTest

    Private Shared Function Screen() As OM_PDCScreen_EMP
        Return New OM_PDCScreen_EMP With {.ScrXmlSchema = "SAM_tPDCScreen_EMP.xml", .ScrXmlCaption = "SAM_tPDC_Caption.xml"}
    End Function

    ''' <summary>
    ''' Index 6 of the first array is DraweeBank and index 14 is DataGrid1, which are the slots the
    ''' bracket test overwrites. The 7000 and 2 in BRS_tBillsReceivDet are replaced by the posted
    ''' figures in the view test.
    ''' </summary>
    Private Shared Function Instr(Optional ByVal grid As String = "", Optional ByVal pk As String = "", Optional ByVal instrno As String = "500100") As String()()
        Return {New String() {"TBLCONTROL", "BrID=001", "Instrno=" & instrno, "ProcessDt=15/12/2026", "CMPID=C1", "DCMPID=", "DraweeBank=City Bank", "BranchName=Main",
                              "AcctNo=", "StaffNo=", "MICRNo=1234", "ChequeType=E", "FromChqDt=01/12/2026", "ToChqDt=31/12/2026", "DataGrid1=" & grid, "TotalChequeNo=",
                              "AssetCode=", "SecAmtChk=N", "SecPercentLBound=5", "SecPercentUBound=9"},
                New String() {"BRS_tBillsReceivDet", "BRSPrdId=CL", "BRSAcctId=900", "TotalChequeAmount=7000", "ToChequeNo=2"},
                New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}, New String() {"TBLOMTASK"}}
    End Function

    ''' <summary>
    ''' Single-letter N, M, U, V, H and G fetch, while NC, MC, A, R, NF, GF and GC set. Unlike the
    ''' cancel screen's Run, no evScrId is added.
    ''' </summary>
    Private Shared Function Run(ByVal env As String, ByVal tables()() As String) As String()
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req("evLogTime=10:00;" & env, tables)
        Return If("NMUVHG".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml), Screen().FnSetToDB(xml))
    End Function

    ''' <summary>Two staff of company C1 with loan accounts 77 and 78.</summary>
    Private Shared Sub Staff()
        ' Each row ends with account, name, staff number and amount. The amounts 4000 and 3000
        ' become the cheque amounts of accounts 77 and 78.
        Sql("INSERT INTO BRS_tInstrAcctLink VALUES ('C1', 'Acme', '001', 'HL', '77', 'Asha', 'S1', '4000'), ('C1', 'Acme', '001', 'HL', '78', 'Ravi', 'S2', '3000')")
    End Sub

    ''' <summary>The grid that the modify fetch gives for the instrument, after a change of it is queued.</summary>
    Private Shared Function Queued() As String
        ' Returns the fetched grid so that a later approve or reject sends the same rows the
        ' change was queued with.
        Staff()
        Dim g = Field(Run("evOprtnTag=M", Instr())(1), "DataGrid1")
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC", Instr(g))(1)))
        Return g
    End Function

    Private Shared Function Cheque(ByVal acct As String) As String
        ' Gives Approved, SendToEdit and the amount of the account's cheque numbered as the
        ' instrument, for example "NY|4000" while queued. It gives Nothing when there is no such
        ' cheque.
        Return Sql("SELECT Approved || SendToEdit || '|' || ChequeAmt FROM SAM_tPDC WHERE AcctID = @a AND ChequeNo = '500100'", "@a", acct)
    End Function

    <Fact>
    Public Sub InitPageTakesBusinessDate()
        Assert.Equal("15/12/2026", Field(Screen().FnInitPage(Req("evBusnsDt=15/12/2026", Instr()))(1), "ProcessDt"))
    End Sub

    <Fact>
    Public Sub NewOfUnrecordedInstrumentIsOffered()
        Assert.Equal("-1", Run("evOprtnTag=N", Instr())(0))
    End Sub

    <Fact>
    Public Sub ModifyListsStaffAccountsWithInstalments()
        Staff()
        Dim m = Run("evOprtnTag=M", Instr())
        Assert.Equal("-1", m(0))
        ' There is one grid row per staff account, so TotalChequeNo and ToChequeNo both come to 2.
        Assert.Contains("ChequeAmt=""3000""", Field(m(1), "DataGrid1"))
        Assert.Equal("2", Field(m(1), "TotalChequeNo"))
        Assert.Equal("2", Field(m(1), "ToChequeNo"))
    End Sub

    <Fact>
    Public Sub ModifyOfCompanyWithoutStaffGivesV017()
        Dim m = Run("evOprtnTag=M", Instr())
        Assert.Equal("1", m(0))
        Assert.Equal("V017", Codes(m(1)))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuRecordsApprovedInstrument()
        ' Menu M02 records the instrument approved at once, with LSTAPPRVDBY "Auto" and MICRNo
        ' taken from the request. A second N for it is then answered "1".
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Instr())
        Assert.Equal("P020", Codes(r(1)))
        Assert.Equal("Y|Auto|1234", Sql("SELECT Approved || '|' || LSTAPPRVDBY || '|' || MICRNo FROM SAM_tPDCInstr"))
        Assert.Equal("1", Run("evOprtnTag=N", Instr())(0))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsQueued()
        ' Without M02 the instrument is stored unapproved and P006 is returned.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Instr())(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM SAM_tPDCInstr"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuThenApproveApprovesStaffCheques()
        Staff()
        Dim g = Field(Run("evOprtnTag=M", Instr())(1), "DataGrid1")
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Instr(g))(1)))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Instr(g))(1)))
        ' After approval, account 77's cheque is approved and its SendToEdit is cleared, giving
        ' "YN|4000".
        Assert.Equal("YN|4000", Cheque("77"))
    End Sub

    <Fact>
    Public Sub CreateWithoutInstrumentNumberIsRefusedWithV017()
        Dim r = Run("evOprtnTag=NC", Instr(instrno:=""))
        Assert.Equal("V017", Codes(r(1)))
        ' Besides V017, the message text names the missing field.
        Assert.Contains("Instrument number", r(1))
    End Sub

    <Fact>
    Public Sub StaffChequesWaitForApprovalThenAreApproved()
        Dim g = Queued()
        Assert.Equal("NY|4000", Cheque("77"))
        ' MAX(PkID) picks the newest queue entry, which is the one Queued made. Its grid lists
        ' Ravi.
        Dim u = Run("evOprtnTag=U", Instr(pk:=Sql("SELECT MAX(PkID) FROM FRW_tUnAuth")))
        Assert.Contains("Ravi", Field(u(1), "DataGrid1"))
        Dim a = Run("evOprtnTag=A;evUsrId=U2", Instr(g))
        Assert.Equal("P003", Codes(a(1)))
        Assert.Equal("YN|3000", Cheque("78"))
        Assert.Equal("Y", Sql("SELECT Approved FROM SAM_tPDCInstr"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ApprovalRecordsCreator()
        Run("evOprtnTag=A;evUsrId=U2", Instr(Queued()))
        ' CrtdBy on the instrument is set to the approver, U2.
        Assert.Equal("U2", Sql("SELECT CrtdBy FROM SAM_tPDCInstr"))
    End Sub

    <Fact>
    Public Sub ChequeNumberAnAccountHasIsRefused()
        Staff()
        Dim g = Field(Run("evOprtnTag=M", Instr())(1), "DataGrid1")
        ' Account 78 already holds cheque 500100, so the whole change is refused. The message
        ' names the number, and no cheque is written for 77 either.
        Sql("INSERT INTO SAM_tPDC (BrID, PrdID, AcctID, ChequeNo, Status, Approved) VALUES ('001', 'HL', '78', '500100', 'O', 'Y')")
        Dim r = Run("evOprtnTag=MC", Instr(g))
        Assert.Equal("0", r(0))
        Assert.Contains("500100", Field(r(1), "TEXT"))
        Assert.Null(Cheque("77"))
    End Sub

    <Fact>
    Public Sub ChangeKeepsBracketsOfDraweeBankAsText()
        Staff()
        Dim t = Instr()
        t(0)(6) = "DraweeBank=A<b>"
        Dim g = Field(Run("evOprtnTag=M", t)(1), "DataGrid1")
        ' The grid is refetched with the changed tables and put back into slot 14 before MC.
        t(0)(14) = "DataGrid1=" & g
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC", t)(1)))
        ' The brackets are kept as text. BankName is DraweeBank, then a comma and a space, then
        ' BranchName.
        Assert.Equal("A<b>, Main", Sql("SELECT BankName FROM SAM_tPDC WHERE AcctID = '77'"))
    End Sub

    <Fact>
    Public Sub RejectMarksWaitingChequesRejected()
        Dim g = Queued()
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Instr(g))(1)))
        ' Reject sets SendToEdit R while the cheque stays unapproved.
        Assert.Equal("NR|4000", Cheque("77"))
    End Sub

    <Fact>
    Public Sub RejectWithNothingPendingIsNotReportedAsDone()
        Assert.Equal("0", Run("evOprtnTag=R;evUsrId=U2", Instr())(0))
    End Sub

    <Fact>
    Public Sub ViewListsPostedBillsAndHistoryTheApprovedCheque()
        Dim g = Queued()
        Run("evOprtnTag=A;evUsrId=U2", Instr(g))
        ' This posted bill of 4000 for account 77 is what V reports, instead of the 7000 the
        ' request carried.
        Sql("INSERT INTO BRS_tBillsReceivDet (BRDID, BrID, AcctID, ChequeNo, ChequeAmt, ToChqDt, BRSPrdId, BRSAcctId) VALUES ('1', '001', '77', '500100', '4000', '31/12/2026', 'CL', '900')")
        Dim v = Run("evOprtnTag=V", Instr())
        Assert.Equal("-1", v(0))
        Assert.Equal("4000", Field(v(1), "TotalChequeAmount"))
        ' H with pk 1 reads the history row of the approved cheque.
        Assert.Equal("500100", Field(Run("evOprtnTag=H", Instr(pk:="1"))(1), "ChequeNo"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' NF saves a draft, G with pk 1 returns it, GF rewrites it with instrument 500200, and GC
        ' on M02 creates the instrument from it.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Instr())(1)))
        Assert.Equal("500100", Field(Run("evOprtnTag=G", Instr(pk:="1"))(1), "Instrno"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Instr(pk:="1", instrno:="500200"))(1)))
        Assert.Equal("-1", Run("evOprtnTag=GC;evMnuId=M02", Instr(pk:="1", instrno:="500200"))(0))
        Assert.Equal("500200", Sql("SELECT Instrno FROM SAM_tPDCInstr"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesInstrumentAndItsOpenCheques()
        Dim g = Queued()
        ' The queued cheques exist before the instrument is created directly, so delete has the
        ' instrument row and both open cheques to remove.
        Run("evOprtnTag=NC;evMnuId=M02", Instr())
        Dim d = Screen().FnDeleteFrmDB(Req("evLogTime=10:00;evOprtnTag=D", Instr()))
        Assert.Equal("P004", Codes(d(1)))
        Assert.Equal("0|0", Sql("SELECT (SELECT COUNT(*) FROM SAM_tPDCInstr) || '|' || (SELECT COUNT(*) FROM SAM_tPDC)"))
    End Sub

    <Fact>
    Public Sub SecurityCheckOffDisablesTask()
        ' SecAmtChk is N in the default tables, so onchange answers TSK_DSB and turns the
        ' SecPercentUBound of 9 into 0.
        Dim r = Screen().FnCallFrmUIEvent(Req("", Instr()), "SecAmtChk", "onchange")
        Assert.Equal("TSK_DSB", Field(r(1), "evTASKNAME"))
        Assert.Equal("0", Field(r(1), "SecPercentUBound"))
    End Sub

    <Fact>
    Public Sub SecurityCheckOnEnablesTask()
        ' The request holds fields as XML elements, so replacing the element text flips SecAmtChk
        ' to Y for this call only.
        Dim r = Screen().FnCallFrmUIEvent(Req("", Instr()).Replace("<SecAmtChk>N<", "<SecAmtChk>Y<"), "SecAmtChk", "onchange")
        Assert.Equal("TSK_ENB", Field(r(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItemsAreAccountsWithApprovedCheques()
        ' Approving the queued change gives account 77 an approved cheque, which lets it appear
        ' among the list items.
        Run("evOprtnTag=A;evUsrId=U2", Instr(Queued()))
        Assert.Equal("001|HL|77", Field(Screen().FnRtnListItem("PDCAcct", Req("", Instr())), "ItemCode"))
    End Sub
End Class
