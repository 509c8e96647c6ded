Imports Xunit

''' <summary>The risk assessment screen; InPrincipalTests runs the same tests on the in-principle screen.</summary>
Public Class RiskAssessmentTests
    Inherits ScreenTest

    ''' <summary>
    ''' Overridable so a subclass can rerun these tests on another screen class. Each call gives a
    ''' new object, except where a test keeps one.
    ''' </summary>
    Protected Overridable Function Screen() As Object
        Return New WELNONO.OM_LOANS.OM_RiskAssessment With {.ScrXmlSchema = "BRS_tInstEnt.xml", .ScrXmlCaption = "BRS_tInstEnt_Caption.xml"}
    End Function

    ''' <summary>The account under which the screen keeps the assessment of account A1 of product HL.</summary>
    Protected Overridable ReadOnly Property Acct As String = "A1"

    ''' <summary>An address of the assessment as the screen's address list carries it.</summary>
    Private Function Addr() As String
        ' Address list for HAddTr. Its ID joins branch, product and Acct with "|", so a subclass
        ' that changes Acct gets matching addresses.
        Return "<NewDataSet><ITEMDET PURPOSE=""BRS"" ID=""001|HL|" & Acct & """ SUBID=""1"" ADDTYPE=""HOME"" ADDDETL=""1 Main St"" STATUS=""I"" /></NewDataSet>"
    End Function

    ''' <summary>
    ''' Builds the four request tables: the record row, Lon_select with blank OLD columns,
    ''' TBLCONTROL carrying the address list in HAddTr, and TBLCONTROLDEF with the key pk. prd ""
    ''' drives the V017 case, and isParent feeds the CHKIsParent event.
    ''' </summary>
    Protected Shared Function Risk(Optional ByVal name As String = "Asha", Optional ByVal prd As String = "HL", Optional ByVal pk As String = "", Optional ByVal addr As String = "",
                                   Optional ByVal isParent As String = "False") As String()()
        Return {New String() {"BRS_tInstEnt", "BrID=001", "PrdID=" & prd, "AcctID=A1", "OBnkID=B9", "OBrID=009", "AcctName=" & name, "SigAuthority=Self", "BnkAcctID=77",
                              "AcctOpeningDate=01/01/2026", "Status=O", "IsParent=" & isParent},
                New String() {"Lon_select", "OCCOLD=", "IIROLD=", "NETOLD=", "PRIMEOLD=", "LTVOLD="},
                New String() {"TBLCONTROL", "HAddTr=" & addr, "OprBrID=", "BusnsDt=", "AddressRO="}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}}
    End Function

    Protected Function Run(ByVal env As String, ByVal tables()() As String) As String()
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        Dim xml As String = Req(env, tables)
        ' Tag D goes to FnDeleteFrmDB. Saves pass "N" as FnSetToDB's second argument, as the
        ' direct calls in SecondChangeOnOneScreenObjectIsSaved do too.
        If tag = "D" Then Return Screen().FnDeleteFrmDB(xml)
        Return If("NMUVHG".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml), Screen().FnSetToDB(xml, "N"))
    End Function

    Private Function Row(ByVal col As String) As String
        ' col is put into the SQL as written, so tests can ask for joined expressions such as
        ' AcctName || '|' || SendToEdit. The account is bound as @a from Acct, so a subclass reads
        ' its own row.
        Return Sql("SELECT " & col & " FROM BRS_tInstEnt WHERE BrID = '001' AND PrdID = 'HL' AND AcctID = @a", "@a", Acct)
    End Function

    <Fact>
    Public Sub InitPageTakesBranchAndDateFromEnvironment()
        ' The environment's branch 042 and business date come back in the reply, with AddressRO N.
        Dim r As String() = Screen().FnInitPage(Req("evBrId=042", Risk()))
        Assert.Equal("042", Field(r(1), "BrID"))
        Assert.Equal("15/12/2026", Field(r(1), "BusnsDt"))
        Assert.Equal("N", Field(r(1), "AddressRO"))
    End Sub

    <Fact>
    Public Sub NewShowsTheLoanAccountsEarlierFigures()
        ' The N fetch fills the OLD columns from the account's LON_tAcctMIS row: OCCOLD takes its
        ' first value and LTVOLD its last.
        Sql("INSERT INTO LON_tAcctMIS VALUES (@a, 'Farmer', '35', '40000', 'House', '70')", "@a", Acct)
        Dim r = Run("evOprtnTag=N", Risk())
        Assert.Equal("-1", r(0))
        Assert.Equal("Farmer", Field(r(1), "OCCOLD"))
        Assert.Equal("70", Field(r(1), "LTVOLD"))
    End Sub

    <Fact>
    Public Sub NewWithoutProductIsRefusedWithV017()
        ' Without a product, the new fetch answers "0" with V017.
        Dim r = Run("evOprtnTag=N", Risk(prd:=""))
        Assert.Equal("0", r(0))
        Assert.Equal("V017", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuWritesWithItsNumber()
        ' On M02 the record is written at once with SeqNo 1, SendToEdit N and one history row.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Risk())
        Assert.Equal("-1", r(0))
        Assert.Equal("Asha|1|N", Row("AcctName || '|' || SeqNo || '|' || SendToEdit"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM BRS_tInstEnt_H"))
    End Sub

    ''' <summary>SendToEdit of a create on a menu that needs approval: "Y" where the screen queues it.</summary>
    Protected Overridable ReadOnly Property CreateFlag As String = "Y"

    <Fact>
    Public Sub CreateFromDraftOnApprovalMenuIsPendingWhereQueued()
        ' Without a menu id, a create from a draft ends with SendToEdit equal to CreateFlag, "Y"
        ' here. A subclass overrides the property where its screen writes another value.
        Run("evOprtnTag=GC", Risk())
        Assert.Equal(CreateFlag, Row("SendToEdit"))
    End Sub

    <Fact>
    Public Sub CreateTwiceIsRefusedWithE002()
        Run("evOprtnTag=NC;evMnuId=M02", Risk())
        ' A second create for the same key answers E002 and keeps the first name.
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Risk("Ravi"))
        Assert.Equal("E002", Codes(r(1)))
        Assert.Equal("Asha", Row("AcctName"))
    End Sub

    <Fact>
    Public Sub ModifyOnDirectMenuWritesRecordAndAddresses()
        Run("evOprtnTag=NC;evMnuId=M02", Risk())
        ' The direct modify writes the new name and stores the HAddTr address list in SAM_tAddDetl
        ' under purpose BRS.
        Dim r = Run("evOprtnTag=MC;evMnuId=M02", Risk("Ravi", addr:=Addr))
        Assert.Equal("P001", Codes(r(1)))
        Assert.Equal("Ravi", Row("AcctName"))
        Assert.Equal("1 Main St", Sql("SELECT ADDDETL FROM SAM_tAddDetl WHERE PURPOSE = 'BRS'"))
    End Sub

    <Fact>
    Public Sub ModifyFetchShowsRecordAndItsAddresses()
        Run("evOprtnTag=NC;evMnuId=M02", Risk())
        Run("evOprtnTag=MC;evMnuId=M02", Risk(addr:=Addr))
        ' The modify fetch returns the record with its saved addresses in HAddTr, and
        ' evRecModifiedStatus N because nothing waits.
        Dim m = Run("evOprtnTag=M;evMnuId=M02", Risk(""))
        Assert.Equal("-1", m(0))
        Assert.Equal("Asha", Field(m(1), "AcctName"))
        Assert.Contains("1 Main St", Field(m(1), "HAddTr"))
        Assert.Equal("N", Field(m(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuIsQueuedApprovedAndRejected()
        Run("evOprtnTag=NC;evMnuId=M02", Risk())
        Run("evOprtnTag=MC", Risk("Ravi", addr:=Addr))
        Assert.Equal("Y", Row("SendToEdit"))
        ' The key of the queued change is the highest PkID in FRW_tUnAuth, the entry just added. U
        ' shows the queued name. After U2's approval, SendToEdit is back to N, and a second queued
        ' change rejected by U2 gives P004 and R.
        Dim u = Run("evOprtnTag=U", Risk("", pk:=Sql("SELECT MAX(PkID) FROM FRW_tUnAuth")))
        Assert.Equal("Ravi", Field(u(1), "AcctName"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Risk("Ravi"))(1)))
        Assert.Equal("N", Row("SendToEdit"))
        Run("evOprtnTag=MC", Risk("Meera", addr:=Addr))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Risk("Meera"))(1)))
        Assert.Equal("R", Row("SendToEdit"))
    End Sub

    <Fact>
    Public Sub ModifyOnApprovalMenuLeavesRecordUntilApproved()
        Run("evOprtnTag=NC;evMnuId=M02", Risk())
        Run("evOprtnTag=MC", Risk("Meera", addr:=Addr))
        ' While the change waits, the row keeps its old name with SendToEdit Y. A reject sets R
        ' and still keeps the old name.
        Assert.Equal("Asha|Y", Row("AcctName || '|' || SendToEdit"))
        Run("evOprtnTag=R;evUsrId=U2", Risk("Meera"))
        Assert.Equal("Asha|R", Row("AcctName || '|' || SendToEdit"))
    End Sub

    <Fact>
    Public Sub SecondChangeOnOneScreenObjectIsSaved()
        ' Keeps one screen object for a create and two direct modifies. The last one carries its
        ' own evDateTime, must answer "-1" and must leave its name in the row.
        Dim om = Screen()
        om.FnSetToDB(Req("evOprtnTag=NC;evMnuId=M02", Risk()), "N")
        om.FnSetToDB(Req("evOprtnTag=MC;evMnuId=M02", Risk("Ravi", addr:=Addr)), "N")
        Dim r As String() = om.FnSetToDB(Req("evOprtnTag=MC;evMnuId=M02;evDateTime=2026-12-15 10:05:00", Risk("Meera", addr:=Addr)), "N")
        Assert.Equal("-1", r(0))
        Assert.Equal("Meera", Row("AcctName"))
    End Sub

    <Fact>
    Public Sub ApprovalWritesTheQueuedChange()
        Run("evOprtnTag=NC;evMnuId=M02", Risk())
        Run("evOprtnTag=MC", Risk("Ravi", addr:=Addr))
        ' The approval request carries the default name, yet the row ends with the queued one, so
        ' approval writes what was queued and not what the approver sends.
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Risk())(1)))
        Assert.Equal("Ravi|N", Row("AcctName || '|' || SendToEdit"))
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnChange()
        Run("evOprtnTag=NC;evMnuId=M02", Risk())
        Run("evOprtnTag=MC", Risk("Ravi", addr:=Addr))
        ' Approval by the maker, without evUsrId, gets V040.
        Assert.Equal("V040", Codes(Run("evOprtnTag=A", Risk("Ravi"))(1)))
    End Sub

    <Fact>
    Public Sub ViewAndHistoryShowTheRecord()
        Run("evOprtnTag=NC;evMnuId=M02", Risk())
        Dim v = Run("evOprtnTag=V", Risk(""))
        Assert.Equal("-1", v(0))
        Assert.Equal("Asha", Field(v(1), "AcctName"))
        ' History with key 1 returns the record, with AcctID equal to Acct.
        Dim h = Run("evOprtnTag=H", Risk("", pk:="1"))
        Assert.Equal("Asha", Field(h(1), "AcctName"))
        Assert.Equal(Acct, Field(h(1), "AcctID"))
    End Sub

    <Fact>
    Public Sub ViewOfUnknownRecordGivesP019()
        ' A view with nothing stored answers "0" with P019.
        Dim v = Run("evOprtnTag=V", Risk(""))
        Assert.Equal("0", v(0))
        Assert.Equal("P019", Codes(v(1)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedAndUpdated()
        ' NF saves draft 1 with P005, G reads it back, and GF rewrites its ScrXml in FRW_tDraft.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Risk("Draft one"))(1)))
        Dim g = Run("evOprtnTag=G", Risk("", pk:="1"))
        Assert.Equal("Draft one", Field(g(1), "AcctName"))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Risk("Draft two", pk:="1"))(1)))
        Assert.Contains("Draft two", Sql("SELECT ScrXml FROM FRW_tDraft WHERE PkID = 1"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesPendingRecordAndItsEntry()
        Run("evOprtnTag=NC;evMnuId=M02", Risk())
        Run("evOprtnTag=MC", Risk("Ravi", addr:=Addr))
        ' Deleting a record that has a queued change answers P002 and removes both the row and the
        ' pending M01 entry.
        Dim d = Run("evOprtnTag=D", Risk())
        Assert.Equal("P002", Codes(d(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM BRS_tInstEnt"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth WHERE MnuID = 'M01' AND Status = 'P'"))
    End Sub

    <Fact>
    Public Sub ParentFlagSetsTheTask()
        ' Clicking CHKIsParent gives task "TopLevel D" when IsParent is "True" and "TopLevelEn"
        ' when it is "False".
        Assert.Equal("TopLevel D", Field(Screen().FnCallFrmUIEvent(Req("", Risk(isParent:="True")), "CHKIsParent", "onclick")(1), "evTASKNAME"))
        Assert.Equal("TopLevelEn", Field(Screen().FnCallFrmUIEvent(Req("", Risk()), "CHKIsParent", "onclick")(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItemsAreLoanProducts()
        Sql("INSERT INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('HL', 'Housing loan')")
        ' List items come from LON_tPrdMst, with PrdDesc as ItemDesc.
        Dim xml As String = Screen().FnRtnListItem("LoanProduct", Req("", Risk()))
        Assert.Equal("Housing loan", Field(xml, "ItemDesc"))
    End Sub

    <Fact>
    Public Sub AccountNumbersAreIssuedInTurn()
        ' Two calls on two separate screen objects give 1 and then 2, so the running count is not
        ' kept on the object.
        Assert.Equal("1", CStr(Screen().FuncGenAcctID("k", "ACCT")))
        Assert.Equal("2", CStr(Screen().FuncGenAcctID("k", "ACCT")))
    End Sub
End Class
