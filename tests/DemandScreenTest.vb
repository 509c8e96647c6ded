Imports Xunit

''' <summary>
''' The jobs that the demand screens share: each screen's test class gives its screen object, its
''' request and the TBLCONTROL column of its grid. The loan accounts, charges and masters outside
''' this module, and a demand's grid.
''' </summary>
Public MustInherit Class DemandScreenTest
    Inherits ScreenTest

    ''' <summary>
    ''' Run and the list test call this once for every operation, so the steps of one test are tied
    ''' together by the database rows each step leaves behind, not by fields of one screen object,
    ''' as long as overrides return a new object each time.
    ''' </summary>
    Protected MustOverride Function Screen() As Object

    ''' <summary>A request for demand hdr of account acct (branch 001, product P1) with the grid grd.</summary>
    Protected MustOverride Function Demand(ByVal hdr As String, Optional ByVal grd As String = "", Optional ByVal acct As String = "A1", Optional ByVal charge As String = "C1",
                                           Optional ByVal optn As String = "", Optional ByVal pk As String = "") As String()()

    ''' <summary>The TBLCONTROL column that carries the grid.</summary>
    Protected MustOverride ReadOnly Property GridCol As String

    ''' <summary>Environment values that the screen reads besides the usual ones.</summary>
    Protected Overridable ReadOnly Property ExtraEnv As String = ""

    ''' <summary>Account A1 of branch 001, product P1, with a loan amount; A2 without one; charge C1 (100 and 1 %) active, C2 not; option type F.</summary>
    Protected Shared Sub SeedAccounts()
        ' A1 carries a loan amount of 50000 and A2 one of 0;
        ' NewOnAccountWithoutLoanAmountIsRefusedWithV177 relies on A2's zero.
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, CusID, LnAmt) VALUES ('001', 'P1', 'A1', 'CU1', '50000'), ('001', 'P1', 'A2', 'CU2', '0')")
        ' The values are positional, so their order must follow the table's column order; C1's row
        ' ends in 'Y' and C2's in 'N', which is why ListItemsAreActiveCharges expects C1 as the
        ' single item.
        Sql("INSERT INTO LON_tPrdChrg VALUES ('P1', 'C1', 'Processing fee', 'F', '1', '100', '1', 'Y'), ('P1', 'C2', 'Old fee', 'F', '1', '50', '0', 'N')")
        ' Option type F matches the OptnType F that Grid writes into every line.
        Sql("INSERT INTO LON_tDmdOptn VALUES ('P1', 'F', 'Fixed')")
        ' Branch, product and customer masters supply the names a fetch can show; only CU1 gets a
        ' customer row, A2's CU2 has none.
        Sql("INSERT INTO SAM_tBrMst (BrID, BrName) VALUES ('001', 'Main branch')")
        Sql("INSERT INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('P1', 'Personal loan')")
        Sql("INSERT INTO CUS_tCusMst (CusID, AccountName) VALUES ('CU1', 'Asha Rao')")
    End Sub

    ''' <summary>A grid of one charge line of that amount.</summary>
    Protected Shared Function Grid(ByVal amount As String, Optional ByVal charge As String = "C1") As String
        ' One ITEMDET with an empty DemandHdrID and GrdRecStatus; the doubled quotes become
        ' literal quotes, so Grid("175") gives DemAmt="175" and the amount is inserted as given,
        ' unchecked.
        Return $"<ROOT><ITEMDET DemandHdrID="""" ChargeID=""{charge}"" OptnType=""F"" OptnTypeID=""1"" DemAmt=""{amount}"" GrdRecStatus=""""/></ROOT>"
    End Function

    ''' <summary>Fetch for N, M, U, V, H, G; delete for D; else set.</summary>
    Protected Function Run(ByVal env As String, ByVal tables()() As String) As String()
        ' Takes the text after the 11-character "evOprtnTag=" prefix of the first matching item,
        ' so "evOprtnTag=MC;evMnuId=M02" gives "MC"; an env without that item makes First throw.
        Dim tag As String = env.Split(";"c).First(Function(s) s.StartsWith("evOprtnTag=")).Substring(11)
        ' ExtraEnv is joined with no separator here but used alone as the environment in
        ' ListItemsAreActiveCharges, so an override must read correctly both ways.
        Dim xml As String = Req(env & ExtraEnv, tables)
        ' D is checked first and goes to delete, before the fetch test.
        If tag = "D" Then Return Screen().FnDeleteFrmDB(xml)
        ' Only one-letter tags found in NMUVHG fetch; NC, MC, NF, GF, GC, A and R go to FnSetToDB,
        ' and the length check keeps a two-letter tag whose letters stand together in the list,
        ' such as "HG", from being taken for a fetch.
        Return If("NMUVHG".Contains(tag) AndAlso tag.Length = 1, Screen().FnFetchFrmDB(xml), Screen().FnSetToDB(xml, "N"))
    End Function

    ''' <summary>The amounts of a demand's lines.</summary>
    Protected Shared Function Amount(Optional ByVal hdr As String = "1") As String
        ' group_concat joins the amounts of all lines of the header with commas, so a one-line
        ' demand reads "150" and a replace that left the old line behind would read "150,175".
        Return Sql("SELECT group_concat(DemAmt) FROM LON_tDemandDet WHERE DemandHdrID = @h", "@h", hdr)
    End Function

    ''' <summary>Creates demand 1 of A1 with a line of that amount through the menu that writes at once.</summary>
    Protected Sub Approved(Optional ByVal amount As String = "150")
        ' M02 is the menu on which a create is approved at once, so every later step finds an
        ' approved demand 1 with no queued entry.
        Assert.Equal("-1", Run("evOprtnTag=NC;evMnuId=M02", Demand("1", Grid(amount)))(0))
    End Sub

    ''' <summary>
    ''' With no demands stored, a blank header asks for a new number and the screen proposes 1.
    ''' </summary>
    <Fact>
    Public Sub NewGivesNextDemandNumber()
        SeedAccounts()
        Dim r = Run("evOprtnTag=N", Demand(""))
        Assert.Equal("-1", r(0))
        Assert.Equal("1", Field(r(1), "DemandHdrID"))
    End Sub

    ''' <summary>
    ''' A2's loan amount of 0 makes the new request answer status 0 with V177.
    ''' </summary>
    <Fact>
    Public Sub NewOnAccountWithoutLoanAmountIsRefusedWithV177()
        SeedAccounts()
        Dim r = Run("evOprtnTag=N", Demand("", acct:="A2"))
        Assert.Equal("0", r(0))
        Assert.Equal("V177", Codes(r(1)))
    End Sub

    ''' <summary>
    ''' On M02 the header is approved at once, the line lands in both the detail and its history
    ''' table, and nothing is left in the FRW_tUnAuth queue.
    ''' </summary>
    <Fact>
    Public Sub CreateOnDirectMenuIsApprovedWithLinesAndHistory()
        SeedAccounts()
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Demand("1", Grid("150")))
        Assert.Equal("P020", Codes(r(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tDemandHdr WHERE DemandHdrID = '1'"))
        Assert.Equal("150", Amount())
        Assert.Equal("150", Sql("SELECT DemAmt FROM LON_tDemandDet_H"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    ''' <summary>
    ''' Runs without SeedAccounts and with an empty account; the refusal must leave no header row
    ''' behind.
    ''' </summary>
    <Fact>
    Public Sub CreateWithoutAccountIsRefusedWithV017()
        Dim r = Run("evOprtnTag=NC;evMnuId=M02", Demand("1", Grid("150"), acct:=""))
        Assert.Equal("V017", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tDemandHdr"))
    End Sub

    ''' <summary>
    ''' Without M02 the create is queued (P006, Approved N); U with pk 1 returns the pending grid,
    ''' and approval by U2, a user other than the maker, sets Approved Y and empties the queue.
    ''' </summary>
    <Fact>
    Public Sub PendingDemandIsFetchedAndApprovedByAnotherUser()
        SeedAccounts()
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Demand("1", Grid("150")))(1)))
        Assert.Equal("N", Sql("SELECT Approved FROM LON_tDemandHdr"))
        Assert.Contains("150", Field(Run("evOprtnTag=U", Demand("1", pk:="1"))(1), GridCol))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Demand("1"))(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tDemandHdr"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    ''' <summary>
    ''' Rejection by another user marks the header with SendToEdit R.
    ''' </summary>
    <Fact>
    Public Sub RejectMarksDemandRejected()
        SeedAccounts()
        Run("evOprtnTag=NC", Demand("1", Grid("150")))
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Demand("1"))(1)))
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tDemandHdr"))
    End Sub

    ''' <summary>
    ''' The direct modify replaces the 150 line with 175 instead of adding a second line, so Amount
    ''' reads exactly "175".
    ''' </summary>
    <Fact>
    Public Sub ModifyOnDirectMenuReplacesLines()
        SeedAccounts()
        Approved()
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC;evMnuId=M02", Demand("1", Grid("175")))(1)))
        Assert.Equal("175", Amount())
    End Sub

    ''' <summary>
    ''' Without M02 the change waits: the stored amount stays 150 and SendToEdit turns Y, the M
    ''' fetch shows the pending 175, and only the checker's approval writes it.
    ''' </summary>
    <Fact>
    Public Sub ModifyOnApprovalMenuWaitsAndIsFetchedInModify()
        SeedAccounts()
        Approved()
        Run("evOprtnTag=MC", Demand("1", Grid("175")))
        Assert.Equal("150", Amount())
        Assert.Equal("Y", Sql("SELECT SendToEdit FROM LON_tDemandHdr"))
        Assert.Contains("175", Field(Run("evOprtnTag=M", Demand("1"))(1), GridCol))
        Run("evOprtnTag=A;evUsrId=U2", Demand("1"))
        Assert.Equal("175", Amount())
    End Sub

    ''' <summary>
    ''' After a direct approval nothing is pending, so M without M02 is refused with V038.
    ''' </summary>
    <Fact>
    Public Sub ModifyWithoutPendingChangeGivesV038()
        SeedAccounts()
        Approved()
        Assert.Equal("V038", Codes(Run("evOprtnTag=M", Demand("1"))(1)))
    End Sub

    ''' <summary>
    ''' View returns the stored lines inside GridCol and evRecModifiedStatus N.
    ''' </summary>
    <Fact>
    Public Sub ViewShowsLinesAsGrid()
        SeedAccounts()
        Approved()
        Dim v = Run("evOprtnTag=V", Demand("1"))
        Assert.Equal("-1", v(0))
        Assert.Contains("DemAmt=""150""", Field(v(1), GridCol))
        Assert.Equal("N", Field(v(1), "evRecModifiedStatus"))
    End Sub

    ''' <summary>
    ''' After a direct change to 175, the history fetch with pk 1 still returns the 150 line.
    ''' </summary>
    <Fact>
    Public Sub HistoryShowsEarlierLines()
        SeedAccounts()
        Approved()
        Run("evOprtnTag=MC;evMnuId=M02", Demand("1", Grid("175")))
        Assert.Contains("DemAmt=""150""", Field(Run("evOprtnTag=H", Demand("1", pk:="1"))(1), GridCol))
    End Sub

    ''' <summary>
    ''' NF saves a draft, G with pk 1 fetches it with a blank header, GF replaces it with 160, and
    ''' GC on M02 creates the demand and removes the draft row.
    ''' </summary>
    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndCreated()
        SeedAccounts()
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Demand("1", Grid("150")))(1)))
        Assert.Contains("150", Field(Run("evOprtnTag=G", Demand("", pk:="1"))(1), GridCol))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Demand("1", Grid("160"), pk:="1"))(1)))
        Run("evOprtnTag=GC;evMnuId=M02", Demand("1", Grid("160"), pk:="1"))
        Assert.Equal("160", Amount())
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    ''' <summary>
    ''' Delete clears both the header and its detail lines.
    ''' </summary>
    <Fact>
    Public Sub DeleteRemovesDemandAndLines()
        SeedAccounts()
        Approved()
        Assert.Equal("P002", Codes(Run("evOprtnTag=D", Demand("1"))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tDemandHdr"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tDemandDet"))
    End Sub

    ''' <summary>
    ''' Calls FnRtnListItem directly with ExtraEnv as the whole environment; counting
    ''' "&lt;ItemCode&gt;" proves C2, the inactive charge, is left out.
    ''' </summary>
    <Fact>
    Public Sub ListItemsAreActiveCharges()
        SeedAccounts()
        Dim xml As String = Screen().FnRtnListItem("DemandCharge", Req(ExtraEnv, Demand("")))
        Assert.Equal("C1", Field(xml, "ItemCode"))
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(xml, "<ItemCode>").Count)
    End Sub
End Class
