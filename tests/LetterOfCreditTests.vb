Imports WELNONO.OM_LOANS
Imports Xunit

Public Class LetterOfCreditTests
    Inherits ScreenTest

    ''' <summary>
    ''' One office address row. Passed as BenAddressHdn, it is stored in SAM_tAddDetl under purpose
    ''' BEN.
    ''' </summary>
    Private Const BenAddr As String = "<NewDataSet><ITEMDET ADDTYPE=""OFFICE"" ADDDETL=""9 Port Rd"" STATUS=""I"" /></NewDataSet>"

    Public Sub New()
        ' Both menus map to product LC. Customer C1 exists so that fetches can show its name.
        Sql("INSERT INTO LON_tMnuPrd (MnuID, PrdID) VALUES ('M01', 'LC'), ('M02', 'LC')")
        Sql("INSERT INTO CUS_tCusMst (CusID, AccountName) VALUES ('C1', 'Asha Traders')")
    End Sub

    Private Shared Function Screen() As OM_LetterOfCredit
        Return New OM_LetterOfCredit With {.ScrXmlSchema = "LON_tLCCreation.xml", .ScrXmlCaption = "LON_tLCCreation_Caption.xml"}
    End Function

    ''' <summary>
    ''' amount is the first positional parameter, so LC("") blanks it and LC("7777") overrides it.
    ''' Dates here are day/month/year. Index 7 of the first table is the BenName pair.
    ''' </summary>
    Private Shared Function LC(Optional ByVal amount As String = "100000", Optional ByVal prd As String = "LC", Optional ByVal acct As String = "1", Optional ByVal pk As String = "",
                               Optional ByVal benAddr As String = "", Optional ByVal cus As String = "C1") As String()()
        Return {New String() {"LON_tLCCreation", "BrID=001", "PrdID=" & prd, "AcctID=" & acct, "DAcctID=", "CustomerID=" & cus, "CustName=", "BenName=Globex", "BenCharges=B",
                              "BenBankCredit=", "TypeOfLC=IRR", "DateofIssue=15/12/2026", "ExpiryDate=15/06/2027", "Place=Chennai", "Country=IN", "Amount=" & amount,
                              "Variation=5", "Creditavailwith=", "Creditavailby=", "Usance=", "DraftsToBeDrawn=", "Deferredpayment=", "Partialshipment=N", "Transshipments=N",
                              "Shipmentfrom=", "Shipmentto=", "LatestShipDt=", "GoodsDescription=Steel", "Documents=", "Conditions=", "PresentedDoc=", "Instruction="},
                New String() {"SAM_tAddDetl", "ADDRESS="},
                New String() {"TBLCONTROL", "OprBrid=001", "BusinessDt=", "AcctLevelAdd=N", "CusAddressRdOnly=", "BenAddressRdOnly=", "CusAddressHdn=", "BenAddressHdn=" & benAddr},
                New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Private Shared Function Run(ByVal env As String, ByVal tables()() As String) As String()
        ' Takes the text after the 11-character "evOprtnTag=" in the first env part that starts
        ' with it. First throws if no part matches.
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req(env, tables)
        If tag = "D" Then Return Screen().FnDeleteFrmDB(xml)
        ' Only the one-letter tags N, M and U fetch. NC, MC, A, R and any other tag save through
        ' FnSetToDB with a second argument of "N".
        Return If("NMU".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml), Screen().FnSetToDB(xml, "N"))
    End Function

    Private Shared Function Row(ByVal col As String) As String
        ' col is pasted into the SELECT text, so callers pass column expressions such as
        ' concatenations. The row read is always letter 001/LC/1.
        Return Sql("SELECT " & col & " FROM LON_tLCCreation WHERE BrID = '001' AND PrdID = 'LC' AND AcctID = '1'")
    End Function

    ''' <summary>Opens letter 1 through a menu that needs approval and has U2 approve it.</summary>
    Private Shared Sub Approved()
        Run("evOprtnTag=NC", LC())
        ' U2 approves the letter that the default user created on the default menu.
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", LC())(1)))
    End Sub

    <Fact>
    Public Sub InitPageTakesBranchAndTheMenusProduct()
        ' PrdID is sent blank yet comes back as LC, the product the constructor maps to both
        ' menus.
        Dim r = Screen().FnInitPage(Req("evBrId=042", LC(prd:="")))
        Assert.Equal("042", Field(r(1), "BrID"))
        Assert.Equal("LC", Field(r(1), "PrdID"))
    End Sub

    <Fact>
    Public Sub NewGivesNextNumberAndIssueDate()
        ' With AcctID blank, N gives number 1 and copies evBusnsDt into DateofIssue.
        Dim r = Run("evOprtnTag=N;evBusnsDt=16/12/2026", LC(acct:=""))
        Assert.Equal("-1", r(0))
        Assert.Equal("1", Field(r(1), "AcctID"))
        Assert.Equal("16/12/2026", Field(r(1), "DateofIssue"))
    End Sub

    <Fact>
    Public Sub NewWithoutProductIsRefusedWithV017()
        ' Without a product, N answers 0 with V017.
        Dim r = Run("evOprtnTag=N", LC(prd:="", acct:=""))
        Assert.Equal("0", r(0))
        Assert.Equal("V017", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedAtOnce()
        ' On menu M02 the create answers P020 and is stored at once with Approve Y, SendToEdit N
        ' and amount 100000, with no approval step.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", LC())
        Assert.Equal("P020", Codes(r(1)))
        Assert.Equal("Y|N|100000", Row("Approve || '|' || SendToEdit || '|' || Amount"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsPendingWithBeneficiaryAddress()
        ' On the default menu the row is stored with Approve N and SendToEdit Y. The beneficiary
        ' address is stored under ID 001|LC|1, the letter's three keys joined by |, and the same
        ' key names the pending FRW_tUnAuth row.
        Dim r = Run("evOprtnTag=NC", LC(benAddr:=BenAddr))
        Assert.Equal("P006", Codes(r(1)))
        Assert.Equal("N|Y", Row("Approve || '|' || SendToEdit"))
        Assert.Equal("9 Port Rd", Sql("SELECT ADDDETL FROM SAM_tAddDetl WHERE PURPOSE = 'BEN' AND ID = '001|LC|1'"))
        Assert.Equal("P", Sql("SELECT Status FROM FRW_tUnAuth WHERE ScrMVal = '001|LC|1'"))
    End Sub

    <Fact>
    Public Sub CreateOfALetterAlreadyStoredIsRefusedAndNotQueued()
        ' A letter 1 already stored makes NC answer 0 with E002, and nothing is queued.
        Sql("INSERT INTO LON_tLCCreation (BrID, PrdID, AcctID, Amount, Approve) VALUES ('001', 'LC', '1', '50000', 'Y')")
        Dim r = Run("evOprtnTag=NC", LC())
        Assert.Equal("0", r(0))
        Assert.Equal("E002", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub CreateOfANumberTakenMeanwhileIsQueuedUnderTheNextNumber()
        Run("evOprtnTag=NC", LC())
        ' U3 also asks for number 1 after it was taken, and gets AcctID 2, queued under 001|LC|2.
        Assert.Equal("2", Field(Run("evOprtnTag=NC;evUsrId=U3", LC("7777"))(1), "AcctID"))
        Assert.Equal("001|LC|2", Sql("SELECT ScrMVal FROM FRW_tUnAuth WHERE CrtdBy = 'U3'"))
    End Sub

    <Fact>
    Public Sub CreateKeepsAngleBracketsOfTheBeneficiaryAsText()
        Dim tables = LC(benAddr:=BenAddr)
        ' BenName becomes A<b>, and the stored name keeps the angle brackets as typed.
        tables(0)(7) = "BenName=A<b>"
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", tables)(1)))
        Assert.Equal("A<b>", Row("BenName"))
    End Sub

    <Fact>
    Public Sub ModifyFetchShowsLetterCustomerAndAddresses()
        ' Seeds a home address for customer C1, so the fetch can show it beside the beneficiary
        ' address stored by the create.
        Sql("INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDTYPE, ADDDETL) VALUES ('CUS', 'C1', '', 'HOME', '5 Lake Rd')")
        Run("evOprtnTag=NC", LC(benAddr:=BenAddr))
        ' LC("") blanks the amount, so the 100000 in the answer comes from the stored letter.
        Dim m = Run("evOprtnTag=M", LC(""))
        Assert.Equal("-1", m(0))
        Assert.Equal("100000", Field(m(1), "Amount"))
        Assert.Equal("Asha Traders", Field(m(1), "CustName"))
        Assert.Contains("5 Lake Rd", Field(m(1), "CusAddressHdn"))
        Assert.Contains("9 Port Rd", Field(m(1), "BenAddressHdn"))
    End Sub

    <Fact>
    Public Sub ModifyFetchOfUnknownLetterGivesV017()
        ' Letter 9 does not exist, so M answers 1 with V017.
        Dim m = Run("evOprtnTag=M", LC(acct:="9"))
        Assert.Equal("1", m(0))
        Assert.Equal("V017", Codes(m(1)))
    End Sub

    <Fact>
    Public Sub ModifyIsQueuedAndWrittenOnApproval()
        Approved()
        ' MC answers P001, yet the stored amount stays 100000 until approval.
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC", LC("250000"))(1)))
        Assert.Equal("100000", Row("Amount"))
        ' The pending copy is fetched by the highest PkID in FRW_tUnAuth and shows 250000.
        Dim u = Run("evOprtnTag=U", LC("", pk:=Sql("SELECT MAX(PkID) FROM FRW_tUnAuth")))
        Assert.Equal("250000", Field(u(1), "Amount"))
        Run("evOprtnTag=A;evUsrId=U2", LC("250000"))
        ' Approval by U2 writes the new amount, Approve Y and ApprvdBy U2.
        Assert.Equal("250000|Y|U2", Row("Amount || '|' || Approve || '|' || ApprvdBy"))
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnLetter()
        Run("evOprtnTag=NC", LC())
        ' The maker's own approval answers V040 and leaves Approve at N.
        Assert.Equal("V040", Codes(Run("evOprtnTag=A", LC())(1)))
        Assert.Equal("N", Row("Approve"))
    End Sub

    <Fact>
    Public Sub ApprovalOrRejectThatWritesNothingAnswers0()
        Run("evOprtnTag=NC", LC())
        ' The maker's approval answers 0. Rejecting letter 5, which has nothing queued, answers 0
        ' with E001.
        Assert.Equal("0", Run("evOprtnTag=A", LC())(0))
        Dim r = Run("evOprtnTag=R;evUsrId=U2", LC(acct:="5"))
        Assert.Equal("0", r(0))
        Assert.Equal("E001", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ApprovalOfALetterThatIsGoneIsNotReportedApproved()
        Run("evOprtnTag=NC", LC())
        ' Removes the stored letter while its create is still queued.
        Sql("DELETE FROM LON_tLCCreation")
        Dim a = Run("evOprtnTag=A;evUsrId=U2", LC())
        Assert.Equal("0", a(0))
        ' Approval of the vanished letter answers 0 with E001 rather than approval.
        Assert.Equal("E001", Codes(a(1)))
    End Sub

    <Fact>
    Public Sub RejectMarksTheEntryRejected()
        Run("evOprtnTag=NC", LC())
        ' Rejection by U2 answers P004 and marks the queued entry R.
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", LC())(1)))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub DeleteAnswersV099AndKeepsTheLetter()
        Approved()
        ' Delete answers V099, and the letter row remains.
        Dim d = Run("evOprtnTag=D", LC())
        Assert.Equal("V099", Codes(d(1)))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tLCCreation"))
    End Sub

    <Fact>
    Public Sub CustomerEventBringsTheCustomersAddress()
        Sql("INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDTYPE, ADDDETL) VALUES ('CUS', 'C1', '', 'HOME', '5 Lake Rd')")
        ' TXTCustomerID TextChanged fills CusAddressHdn with C1's stored address.
        Dim r As String() = Screen().FnCallFrmUIEvent(Req("", LC()), "TXTCustomerID", "TextChanged")
        Assert.Contains("5 Lake Rd", Field(r(1), "CusAddressHdn"))
        r = Screen().FnCallFrmUIEvent(Req("", LC(cus:="C9")), "TXTCustomerID", "TextChanged")
        ' Customer C9 has no stored address, so CusAddressHdn comes back empty.
        Assert.Equal("", Field(r(1), "CusAddressHdn"))
    End Sub

    <Fact>
    Public Sub AddressButtonsOpenTheAddressDialog()
        Dim r As String() = Screen().FnCallFrmUIEvent(Req("", LC()), "BTNADDRESS", "ServerClick")
        ' Each address button answers with evOMSplValue naming its own hidden field, CusAddressHdn
        ' or BenAddressHdn.
        Assert.Contains("CusAddressHdn", Field(r(1), "evOMSplValue"))
        r = Screen().FnCallFrmUIEvent(Req("", LC()), "BTNBenAddr", "ServerClick")
        Assert.Contains("BenAddressHdn", Field(r(1), "evOMSplValue"))
    End Sub

    <Fact>
    Public Sub ListItemsAreLoanProducts()
        Sql("INSERT INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('LC', 'Letter of credit')")
        ' The list item for LoanProduct describes LC with its PrdDesc.
        Assert.Equal("Letter of credit", Field(Screen().FnRtnListItem("LoanProduct", Req("", LC())), "ItemDesc"))
    End Sub

    <Fact>
    Public Sub NumberCheckIssuesTheNumberOrTheNextFree()
        ' Asked twice for number 1 of LC at branch 001, the check gives 1 and then 2. The second
        ' call gets the next free number even though each call builds a new screen instance.
        Assert.Equal("1", CStr(Screen().FuncGenCodeChk("k", "1", "LC", "001")))
        Assert.Equal("2", CStr(Screen().FuncGenCodeChk("k", "1", "LC", "001")))
    End Sub
End Class
