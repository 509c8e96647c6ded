Imports WELNONO.OM_LOANS
Imports Xunit

Public Class LnApplnRegTests
    Inherits ScreenTest

    ''' <summary>
    ''' One joint applicant row; a direct create copies it into LON_tLnApplnRegdetl.
    ''' </summary>
    Private Const Grid As String = "<NewDataSet><ITEMDET JointID=""C2"" MemberNo=""M2"" AppFName=""Ravi"" AppLName=""K"" /></NewDataSet>"

    Public Sub New()
        ' These names are what the N fetch puts into DBrID and PrdName.
        Sql("INSERT INTO SAM_tBrMst (BrID, BrName) VALUES ('001', 'Main branch')")
        Sql("INSERT INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('HL', 'Housing loan')")
    End Sub

    Private Shared Function Screen() As OM_LnApplnReg
        Return New OM_LnApplnReg With {.ScrXmlSchema = "LON_tLnApplnReg.xml", .ScrXmlCaption = "LON_tLnApplnReg_Caption.xml"}
    End Function

    ''' <summary>An address list; with an owner (as a fetch gives it) or without (as the address editor gives a new one).</summary>
    Private Shared Function Addr(ByVal detl As String, Optional ByVal lano As String = "") As String
        ' For example, Addr("2 Hill Rd", "1") gives ITEMDET PURPOSE="LNAPP" ID="1" SUBID="1"
        ' ADDTYPE="HOME" ADDDETL="2 Hill Rd" STATUS="I"; without lano the owner attributes are
        ' left out.
        Dim owner As String = If(lano = "", "", "PURPOSE=""LNAPP"" ID=""" & lano & """ SUBID=""1"" ")
        Return "<NewDataSet><ITEMDET " & owner & "ADDTYPE=""HOME"" ADDDETL=""" & detl & """ STATUS=""I"" /></NewDataSet>"
    End Function

    Private Shared Function Appln(Optional ByVal lano As String = "1", Optional ByVal name As String = "Asha", Optional ByVal cus As String = "C1", Optional ByVal addr As String = "",
                                  Optional ByVal pk As String = "", Optional ByVal joint As String = "C2") As String()()
        ' The D-prefixed fields and PrdName are left blank for fetches to fill; the address list
        ' goes both into SAM_tAddDetl and into TBLCONTROL's Address, and a blank lano lets a New
        ' fetch issue the number.
        Return {New String() {"LON_tLnApplnReg", "BrID=001", "DBrID=", "PrdID=HL", "DPrdID=", "PrdName=", "LANo=" & lano, "DLANo=", "CusID=" & cus, "MemNo=M1", "Title=Ms",
                              "Initial=A", "MemLName=" & name, "ReceiptDate=15/12/2026", "LnAmt=500000"},
                New String() {"LON_tLnApplnRegdetl", "JointID=" & joint, "MemberNo=", "AppFName=", "AppLName="},
                New String() {"SAM_tAddDetl", "ADDRESS=" & addr},
                New String() {"TBLCONTROL", "Address=" & addr, "BusnsDate=", "OprBrID=", "GRID_GrdXml=" & Grid, "NominAddr="},
                New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    ''' <summary>
    ''' Unlike the letter-of-credit tests, no time is added to env here; each single letter of
    ''' NMUVHG goes to fetch, while two-letter tags such as NC, MC, NF, GF and GC go to save, since
    ''' the length check turns away substrings like "HG".
    ''' </summary>
    Private Shared Function Run(ByVal env As String, ByVal tables()() As String) As String()
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req(env, tables)
        If tag = "D" Then Return Screen().FnDeleteFrmDB(xml)
        ' "N" is passed as the second argument of FnSetToDB for every save.
        Return If("NMUVHG".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml), Screen().FnSetToDB(xml, "N"))
    End Function

    Private Shared Function Row(ByVal col As String, Optional ByVal lano As String = "1") As String
        ' col is put into the SQL as text, so callers pass expressions such as "Approved || '|' ||
        ' SendToEdit"; only LANo is bound as a parameter.
        Return Sql("SELECT " & col & " FROM LON_tLnApplnReg WHERE BrID = '001' AND PrdID = 'HL' AND LANo = @l", "@l", lano)
    End Function

    ''' <summary>Creates application 1 through a menu that writes at once.</summary>
    Private Shared Sub Created()
        ' The assert stops a dependent test early if the setup write fails.
        Assert.Equal("-1", Run("evOprtnTag=NC;evMnuId=M02", Appln(addr:=Addr("1 Main St")))(0))
    End Sub

    <Fact>
    Public Sub InitPageTakesBranchAndDateFromEnvironment()
        ' Appln leaves BusnsDate blank, so the expected value must come from the environment that
        ' Req builds.
        Dim r = Screen().FnInitPage(Req("evBrId=042", Appln()))
        Assert.Equal("042", Field(r(1), "BrID"))
        Assert.Equal("15/12/2026", Field(r(1), "BusnsDate"))
    End Sub

    <Fact>
    Public Sub NewGivesNextNumberAndNames()
        ' With an empty table and a blank LANo, the next number issued is 1.
        Dim r = Run("evOprtnTag=N", Appln(""))
        Assert.Equal("-1", r(0))
        Assert.Equal("1", Field(r(1), "LANo"))
        Assert.Equal("Main branch", Field(r(1), "DBrID"))
        Assert.Equal("Housing loan", Field(r(1), "PrdName"))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuWritesApplicationJointApplicantsAndAddress()
        ' A direct create stores Approved Y and SendToEdit N, marks the address approved, and
        ' writes one history row.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Appln(addr:=Addr("1 Main St")))
        Assert.Equal("P020", Codes(r(1)))
        Assert.Equal("Y|N", Row("Approved || '|' || SendToEdit"))
        Assert.Equal("Ravi", Sql("SELECT AppFName FROM LON_tLnApplnRegdetl WHERE LANo = '1'"))
        Assert.Equal("1 Main St|Y", Sql("SELECT ADDDETL || '|' || APPROVE FROM SAM_tAddDetl WHERE PURPOSE = 'LNAPP' AND ID = '1'"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tLnApplnReg_H"))
    End Sub

    <Fact>
    Public Sub CreateOnApprovalMenuIsQueuedPending()
        ' A queued create stores Approved N and SendToEdit Y; its queue key ScrMVal joins BrID,
        ' PrdID and LANo with pipes, as in '001|HL|1'.
        Dim r = Run("evOprtnTag=NC", Appln(addr:=Addr("1 Main St")))
        Assert.Equal("P006", Codes(r(1)))
        Assert.Equal("N|Y", Row("Approved || '|' || SendToEdit"))
        Assert.Equal("P", Sql("SELECT Status FROM FRW_tUnAuth WHERE MnuID = 'M01' AND ScrMVal = '001|HL|1'"))
    End Sub

    <Fact>
    Public Sub CreateWhenNumberWasTakenSavesNextNumberWithP010()
        Created()
        ' Number 1 already belongs to Created's application, so this save reports P010 and stores
        ' under number 2.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Appln(name:="Meera"))
        Assert.Equal("P010,P020", Codes(r(1)))
        Assert.Equal("Meera", Row("MemLName", "2"))
    End Sub

    <Fact>
    Public Sub QueuedCreateWhenNumberWasTakenIsApprovedUnderNextNumber()
        Created()
        Assert.Equal("P010,P006", Codes(Run("evOprtnTag=NC", Appln(name:="Meera"))(1)))
        ' The checker names number 2 with a blank name, so the name written must come from the
        ' queued entry, and application 1 is left untouched.
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Appln("2", name:=""))(1)))
        Assert.Equal("Meera|Y", Row("MemLName || '|' || Approved", "2"))
        Assert.Equal("Asha", Row("MemLName"))
    End Sub

    <Fact>
    Public Sub CreateWithoutCustomerIsRefusedWithV017()
        ' The refusal writes nothing, not even the application row.
        Dim r = Run("evOprtnTag=NC", Appln(cus:=""))
        Assert.Equal("0", r(0))
        Assert.Equal("V017", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tLnApplnReg"))
    End Sub

    <Fact>
    Public Sub ModifyFetchShowsApplicationGridAndAddress()
        Created()
        ' With a blank name the name in the answer is the stored one.
        Dim m = Run("evOprtnTag=M", Appln(name:=""))
        Assert.Equal("-1", m(0))
        Assert.Equal("Asha", Field(m(1), "MemLName"))
        Assert.Contains("Ravi", Field(m(1), "GRID_GrdXml"))
        Assert.Contains("1 Main St", Field(m(1), "Address"))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesAtOnce()
        Created()
        ' The address is passed with its owner, as a fetch returns it, and the single LNAPP
        ' address row ends up with the new text.
        Dim r = Run("evOprtnTag=MC;evMnuId=M02", Appln(name:="Devi", addr:=Addr("2 Hill Rd", "1")))
        Assert.Equal("P001", Codes(r(1)))
        Assert.Equal("Devi", Row("MemLName"))
        Assert.Equal("2 Hill Rd", Sql("SELECT ADDDETL FROM SAM_tAddDetl WHERE PURPOSE = 'LNAPP'"))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuOfApplicationWithoutAddressWritesAtOnce()
        ' Created without an address list, so the change has no address row to update.
        Run("evOprtnTag=NC;evMnuId=M02", Appln())
        Dim r = Run("evOprtnTag=MC;evMnuId=M02", Appln(name:="Devi"))
        Assert.Equal("P001", Codes(r(1)))
        Assert.Equal("Devi", Row("MemLName"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsAndIsApproved()
        Created()
        ' While queued, the row keeps its old name and SendToEdit Y; approval writes the new name
        ' and sets SendToEdit back to N.
        Run("evOprtnTag=MC", Appln(name:="Devi", addr:=Addr("2 Hill Rd")))
        Assert.Equal("Asha|Y", Row("MemLName || '|' || SendToEdit"))
        Dim u = Run("evOprtnTag=U", Appln(name:="", pk:="1"))
        Assert.Equal("Devi", Field(u(1), "MemLName"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Appln(name:="Devi"))(1)))
        Assert.Equal("Devi|N", Row("MemLName || '|' || SendToEdit"))
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnChange()
        Created()
        Run("evOprtnTag=MC", Appln(name:="Devi", addr:=Addr("2 Hill Rd")))
        Assert.Equal("V040", Codes(Run("evOprtnTag=A", Appln(name:="Devi"))(1)))
        Assert.Equal("Asha", Row("MemLName"))
    End Sub

    <Fact>
    Public Sub RejectMarksApplicationRejected()
        Run("evOprtnTag=NC", Appln())
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Appln())(1)))
        ' Rejection marks the application row itself, not only the queue.
        Assert.Equal("R", Row("SendToEdit"))
    End Sub

    <Fact>
    Public Sub ViewShowsApplicationAndUnknownNumberGivesV023()
        Created()
        Dim v = Run("evOprtnTag=V", Appln(name:=""))
        Assert.Equal("Asha", Field(v(1), "MemLName"))
        ' The V fetch of a number that was never created answers 0.
        Dim bad = Run("evOprtnTag=V", Appln("9"))
        Assert.Equal("0", bad(0))
        Assert.Equal("V023", Codes(bad(1)))
    End Sub

    <Fact>
    Public Sub HistoryShowsEarlierVersionWithNames()
        Created()
        Run("evOprtnTag=MC;evMnuId=M02", Appln(name:="Devi", addr:=Addr("2 Hill Rd", "1")))
        ' After the direct change, history with pk 1 gives the version before it, with the branch
        ' name filled in as a fetch does.
        Dim h = Run("evOprtnTag=H", Appln(name:="", pk:="1"))
        Assert.Equal("Asha", Field(h(1), "MemLName"))
        Assert.Equal("Main branch", Field(h(1), "DBrID"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        ' NF saves a draft, G fetches it by pk 1, GF overwrites it, and GC on the direct menu
        ' creates the application and removes the draft.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Appln(name:="Draft one"))(1)))
        Assert.Equal("Draft one", Field(Run("evOprtnTag=G", Appln(name:="", pk:="1"))(1), "MemLName"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Appln(name:="Draft two", pk:="1"))(1)))
        Dim gc = Run("evOprtnTag=GC;evMnuId=M02", Appln(name:="Draft two", pk:="1"))
        Assert.Equal("-1", gc(0))
        Assert.Equal("Draft two", Row("MemLName"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesApplicationAndJointApplicants()
        Created()
        Assert.Equal("P002", Codes(Run("evOprtnTag=D", Appln())(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tLnApplnReg"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tLnApplnRegdetl"))
    End Sub

    <Fact>
    Public Sub CustomerEventBringsTheCustomersAddress()
        ' A customer's address is stored under PURPOSE CUS with the customer id as ID.
        Sql("INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDTYPE, ADDDETL) VALUES ('CUS', 'C1', '', 'HOME', '5 Lake Rd')")
        Dim r As String() = Screen().FnCallFrmUIEvent(Req("", Appln()), "TXTCusID", "TextChanged")
        Assert.Equal("-1", r(0))
        Assert.Contains("5 Lake Rd", Field(r(1), "Address"))
        ' An unknown customer gives V025 and clears CusID in the answer.
        r = Screen().FnCallFrmUIEvent(Req("", Appln(cus:="C9")), "TXTCusID", "TextChanged")
        Assert.Equal("V025", Codes(r(1)))
        Assert.Equal("", Field(r(1), "CusID"))
    End Sub

    <Fact>
    Public Sub JointApplicantEventBringsTheirAddress()
        ' A joint applicant's address goes to NominAddr, not Address.
        Sql("INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDTYPE, ADDDETL) VALUES ('CUS', 'C2', '', 'HOME', '7 Bay Rd')")
        Dim r As String() = Screen().FnCallFrmUIEvent(Req("", Appln()), "TXTJointID", "TextChanged")
        Assert.Contains("7 Bay Rd", Field(r(1), "NominAddr"))
    End Sub

    <Fact>
    Public Sub ListItemsAreLoanProducts()
        Assert.Equal("Housing loan", Field(Screen().FnRtnListItem("LoanProduct", Req("", Appln())), "ItemDesc"))
    End Sub

    <Fact>
    Public Sub ApplicationNumbersArePeekedThenIssued()
        ' FuncGenLAno peeks without using the number up; FuncSetLAno issues it, so the next peek
        ' moves to 2.
        Assert.Equal("1", Screen().FuncGenLAno("k", "LNAPP"))
        Assert.Equal("1", Screen().FuncSetLAno("k", "LNAPP"))
        Assert.Equal("2", Screen().FuncGenLAno("k", "LNAPP"))
    End Sub
End Class
