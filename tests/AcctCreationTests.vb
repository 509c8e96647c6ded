' Runs the loan account screen class end to end against seeded tables, one round trip at a time,
' the way the front end does. The constructor writes a branch, two customers, a deposit and four
' products with their charges, rates and interest parameters. Acct builds a full request from the
' screen's schema file and default values. Opened, Create, Fetch, SetTag and Decide chain fetches
' and saves, each sending the previous reply back with a new evOprtnTag. Tests then read outcomes
' through Sql on the tables and through Field and Codes on the replies, and several helpers assert
' along the way so a broken step fails where it happens.
Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' xUnit builds a new instance for every test, so this constructor's inserts run before each one.
''' </summary>
Public Class AcctCreationTests
    Inherits ScreenTest

    ''' <summary>The branch, customer (with an address), deposit and products that the account screen reads.</summary>
    Public Sub New()
        ' Customer C1 ends in 'A' in CUS_tCusDetl and is the default everywhere, while C2 ends in
        ' 'I' and is the one the inactive-customer test picks. Deposit D1 of C1 (100000 at 7)
        ' secures the loan against deposit, product 13. The interest slabs give 11 to product 11,
        ' 9 to 12 and 12 to 14. Product 13 has no slab, and its expected 9.00 is the deposit's 7
        ' plus the 2 in its LON_tPrdParam row.
        For Each s As String In {
            "INSERT INTO SAM_tBrMst (BrID, BrName) VALUES ('001', 'Main branch')",
            "INSERT INTO CUS_tCusMst VALUES ('C1', 'Asha Rao'), ('C2', 'Old Client')",
            "INSERT INTO CUS_tCusDetl VALUES ('C1', '001', 'Asha Rao', 'Mrs', 'Ravi Rao', 'M1', '01/01/1980', 'N', 'A'), ('C2', '001', 'Old Client', 'Mr', 'X', 'M2', '01/01/1970', 'N', 'I')",
            "INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDTYPE, ADDDETL, APPROVE) VALUES ('CUS', 'C1', '', 'P', '12 Main Road', 'Y')",
            "INSERT INTO DEP_tDepAcctMst VALUES ('001', 'FD1', 'D1', 'C1', 'Asha Rao', '100000', '15/12/2025', '15/12/2027', 'FD', '7', 'A')",
            "INSERT INTO LON_tPrdMst VALUES ('11', 'Demand loan'), ('12', 'Gold loan'), ('13', 'Loan against deposit'), ('14', 'Cash credit')",
            "INSERT INTO LON_tPrdParam VALUES ('11', 'LNDL', 'Y', '0', '12', '0', 'N', '0', '0', 'Y', 2), ('12', 'LNJL', 'N', '0', '6', '0', 'N', '0', '0', 'N', 2), " &
                "('13', 'LNLOD', 'N', '0', '0', '0', 'Y', '2', '90', 'N', 0), ('14', 'LNCC', 'Y', '1', '0', '0', 'N', '0', '0', 'N', 0)",
            "INSERT INTO LON_tPrdCharge VALUES ('11', '1', 1, 100), ('12', '1', 0.5, 50), ('14', '1', 1, 100), ('13', '1', 0, 0)",
            "INSERT INTO LON_tIntSlab VALUES ('11', '2026-01-01', 0, 10000000, 0, 120, 11), ('12', '2026-01-01', 0, 10000000, 0, 120, 9), ('14', '2026-01-01', 0, 10000000, 0, 120, 12)",
            "INSERT INTO LON_tJLRate (PrdID, BusnsDt, JLMrktRate, IgnoreRate, Approved) VALUES ('12', '01/01/2026', '5000', '5', 'Y')",
            "INSERT INTO LON_tLODDepPrd VALUES ('13', 'FD1', 'Fixed deposit')",
            "INSERT INTO LON_tSplRate VALUES ('S1', 'Staff', -1)"}
            Sql(s)
        Next
        ' Every product, 13 included, gets the same interest parameters. The XML goes in as the
        ' bound parameter @x, so its double quotes need no SQL escaping.
        For Each p As String In {"11", "12", "13", "14"}
            ' The row is built by concatenation: fixed repayment attributes first, then one
            ' AllowOverride="0" attribute, preceded by a space, for each prefix in the list, all
            ' on a single ITEMDET element. The EFI in it is what
            ' NewNumbersTheAccountAndFillsRateAndParameters finds in IntParam.
            Sql("INSERT INTO LON_tPrdIntParam VALUES (@p, @x)", "@p", p, "@x", "<NewDataSet><ITEMDET IntRepayType=""EFI"" IntRepayFreq=""M"" IntRateType=""F""" &
                String.Concat({"IRT", "ICT", "ICmpF", "ICmpFT", "ICF", "ICFT", "PDCT", "IRF", "IRFT", "IRepT", "ICapF", "ICapFT", "IAF", "IAFT", "IDF", "IDFT"}.Select(Function(f) " " & f & "AllowOverride=""0""")) &
                " /></NewDataSet>")
        Next
    End Sub

    ''' <summary>A request of the screen: every table and column of its schema file, one row each, with the values given ("Table.Col=Value").</summary>
    Private Shared Function Acct(ByVal env As String, ParamArray vals() As String) As String
        Dim doc As New XmlDocument
        ' The schema file is read from the Screens folder beside the test assembly, so the request
        ' carries every column the screen declares, even those no test sets.
        doc.Load(Path.Combine(AppContext.BaseDirectory, "Screens", "LON_tInstEnt.xml"))
        ' Keys are "Table.Col" and values are the text after the first '='.
        Dim given As New Dictionary(Of String, String)
        ' The defaults describe one loan: 120000 sanctioned on 15/12/2026 for 12 months, repaid
        ' from 01/01/2027. It is secured on deposit D1 with 90000 eligible and on two gold items
        ' (Chain and Ring). Their weights and values agree with JLTot. The caller's vals come
        ' after the defaults, so a repeated key such as CusID=C2 overwrites the default.
        For Each v As String In {"LON_tInstEnt.BrID=001", "LON_tInstEnt.OprBrID=001", "LON_tInstEnt.CusBrID=001", "LON_tInstEnt.CusID=C1", "LON_tInstEnt.MemLName=Asha Rao",
                                 "LON_tInstEnt.SanctionDt=15/12/2026", "LON_tInstEnt.SanctionAmt=120000", "LON_tInstEnt.TenureYears=1", "LON_tInstEnt.TenureMonths=12",
                                 "LON_tInstEnt.TenureDays=0", "LON_tInstEnt.RepayStDt=01/01/2027", "LON_tInstEnt.IntVariance=LT", "LON_tInstEnt.IntVarRate=0", "LON_tInstEnt.AcctLevelAdd=N",
                                 "LON_tInstEnt.JLOptionChg=Indi", "LON_tInstEnt.LnAmt=100000", "TBLCONTROL.LODGrid_GridRecCnt=0", "SAM_tLienRefDet.BrID_SAM_tLienRefDet=001", "SAM_tLienRefDet.PrdID_SAM_tLienRefDet=FD1", "SAM_tLienRefDet.AcctID_SAM_tLienRefDet=D1",
                                 "TBLCONTROL.JLDetlGrid_TotXml=" & JLTot,
                                 "TBLCONTROL.JLDetlGrid_GrdXml=<NewDataSet><ITEMDET SeqNo=""1"" Coll_ID="""" ItemDesc=""Chain"" NoOfItems=""1"" GrossWt=""12"" NetWt=""11"" ItemValue=""55000"" GrdRecStatus="""" />" &
                                 "<ITEMDET SeqNo=""2"" Coll_ID="""" ItemDesc=""Ring"" NoOfItems=""1"" GrossWt=""8"" NetWt=""8"" ItemValue=""40000"" GrdRecStatus="""" /></NewDataSet>",
                                 "TBLCONTROL.LODGrid_TotXml=<EligibleAmt>90000</EligibleAmt>",
                                 "TBLCONTROL.LODGrid_GrdXml=<NewDataSet><ITEMDET BrID=""001"" PrdID=""FD1"" AcctID=""D1"" DepInterestRate=""7"" EligibleAmt=""90000"" GrdRecStatus="""" /></NewDataSet>"}.Concat(vals)
            ' Splitting at the first '=' only keeps values that contain '=' whole, such as the
            ' grid XML with its attributes. Every entry must contain at least one '=' for p(1) to
            ' exist.
            Dim p() As String = v.Split("="c, 2)
            given(p(0)) = p(1)
        Next
        Dim tables As New List(Of String())
        ' Each element under the root is a table and each of its child nodes is a column.
        ' Whitespace or comment nodes at table level are skipped.
        For Each t As XmlNode In doc.DocumentElement.ChildNodes
            If t.NodeType <> XmlNodeType.Element Then Continue For
            ' Each row array is the table name followed by "Col=Value" per column, with an empty
            ' value where nothing names it. For example, with PrdID=11 given, the LON_tInstEnt row
            ' holds "PrdID=11" and "AcctID=".
            tables.Add({t.Name}.Concat(t.ChildNodes.Cast(Of XmlNode).Select(Function(c) c.Name & "=" & If(given.ContainsKey(t.Name & "." & c.Name), given(t.Name & "." & c.Name), ""))).ToArray())
        Next
        ' env is the semicolon-separated environment (evOprtnTag, evScrId and so on). Req, from
        ' the base class, joins it with the rows into the request string the screen methods take.
        Return Req(env, tables.ToArray())
    End Function

    ''' <summary>
    ''' These are the totals of the two default items. Gross weight is 12 + 8 = 20 and net is 11 + 8
    ''' = 19, one less by the IgnoreWt of 1. Value is 55000 + 40000 = 95000, which is also 19 × the
    ''' 5000 market rate. 71250 is three quarters of 95000 and lies below the 120000 sanction.
    ''' </summary>
    Private Const JLTot As String = "<NoOfItems>2</NoOfItems><GrWt>20</GrWt><IgnoreWt>1</IgnoreWt><NetWt>19</NetWt><JLValue>95000</JLValue><EligibleAmt>71250</EligibleAmt>"

    Private Shared Function Screen() As OM_AcctCreation
        ' A new screen object per call, so no instance field carries from a fetch to the save that
        ' follows it; only the XML and the database do.
        Return New OM_AcctCreation With {.ScrXmlSchema = "LON_tInstEnt.xml", .ScrXmlCaption = "LON_tInstEnt_Caption.xml"}
    End Function

    ''' <summary>The reply to a request whose evOprtnTag the XML already holds, as the front end sends the screen back.</summary>
    Private Shared Function SetTag(ByVal xml As String, ByVal tag As String, Optional ByVal mnu As String = Nothing) As String
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        ' The reply must contain evOprtnTag and ERRMSG, and evMnuId when mnu is given. Otherwise
        ' SelectSingleNode returns Nothing and setting InnerText throws.
        doc.SelectSingleNode("//evOprtnTag").InnerText = tag
        If mnu IsNot Nothing Then doc.SelectSingleNode("//evMnuId").InnerText = mnu
        ' Approve and reject go out as user U2, so the checker differs from the maker. All other
        ' tags keep the request's own user, which the stamp checks expect to be U1.
        If tag = "A" OrElse tag = "R" Then doc.SelectSingleNode("//evUsrId").InnerText = "U2"
        ' The totals of the grids, which the front end computes.
        For Each tot As String() In {New String() {"JLDetlGrid_TotXml", JLTot}, New String() {"LODGrid_TotXml", "<EligibleAmt>90000</EligibleAmt>"}}
            ' Looked up under DATA/TBLCONTROL, where SetVal adds it if needed.
            Dim n As XmlNode = doc.SelectSingleNode("//DATA/TBLCONTROL/" & tot(0))
            ' A total the reply already holds is kept; only a missing or empty one is filled, for
            ' example with JLTot for the gold item grid.
            If n Is Nothing OrElse n.InnerText = "" Then SetVal(doc, "TBLCONTROL", tot(0), tot(1))
        Next
        ' The messages of the reply being answered are cleared so they do not travel back as input
        ' to the next call.
        doc.SelectSingleNode("//ERRMSG").InnerXml = ""
        Return doc.OuterXml
    End Function

    ''' <summary>A new account (N) of the screen and product with its customer looked up (by the deposit for a loan against deposit).</summary>
    Private Function Opened(ByVal scr As String, ByVal prd As String, ByVal mnu As String) As String
        ' Renewal screens (names starting LS1) do not open a blank account. They create gold loan
        ' 1 and open it for renewal, and prd is ignored for them.
        If scr.StartsWith("LS1") Then Return Renewal(scr, mnu)
        ' Fetch N issues the account number; that reply, not the original request, is what the
        ' lookup event receives.
        Dim n = Screen().FnFetchFrmDB(Acct("evOprtnTag=N;evScrId=" & scr & ";evMnuId=" & mnu, "LON_tInstEnt.PrdID=" & prd))
        Assert.Equal("-1", n(0))
        ' A loan against deposit finds its customer through the deposit account field (D1 belongs
        ' to C1); the other products use the customer ID field.
        Dim c = If(prd = "13", Screen().FnCallFrmUIEvent(n(1), "TXTAcctID_SAM_tLienRefDet", "TextChanged"), Screen().FnCallFrmUIEvent(n(1), "TXTCusID", "TextChanged"))
        Assert.Equal("-1", c(0))
        ' The returned XML still carries evOprtnTag N, so callers switch it with SetTag before
        ' saving.
        Return c(1)
    End Function

    ''' <summary>Creates a new account (NC) through the menu: M02 writes at once, M01 queues it.</summary>
    Private Function Create(ByVal scr As String, ByVal prd As String, ByVal mnu As String) As String()
        ' Going through SetTag means the grid totals are filled and the opened reply's messages
        ' dropped before NC is sent.
        Return Screen().FnSetToDB(SetTag(Opened(scr, prd, mnu), "NC"), False)
    End Function

    ''' <summary>Sets a value of the screen XML, adding the element where the reply lacks it.</summary>
    Private Shared Sub SetVal(ByVal doc As XmlDocument, ByVal table As String, ByVal col As String, ByVal value As String)
        ' The table element must already exist under DATA; only the column element is created on
        ' demand.
        Dim t As XmlNode = doc.SelectSingleNode("//DATA/" & table)
        ' The two-argument If evaluates AppendChild only when SelectSingleNode returns Nothing, so
        ' an existing column is reused rather than duplicated.
        Dim c As XmlNode = If(t.SelectSingleNode(col), t.AppendChild(doc.CreateElement(col)))
        c.InnerText = value
    End Sub

    ''' <summary>
    ''' Opens an existing account with the given tag. pk picks the stored row that U, H and G read
    ''' (queue PkID, HistID, draft PkID) and is sent as TBLCONTROLDEF.HDU_PK_ID. mnu defaults to the
    ''' direct menu M02.
    ''' </summary>
    Private Function Fetch(ByVal scr As String, ByVal prd As String, ByVal tag As String, ByVal acctID As String, Optional ByVal pk As String = "", Optional ByVal mnu As String = "M02") As String()
        Return Screen().FnFetchFrmDB(Acct("evOprtnTag=" & tag & ";evScrId=" & scr & ";evMnuId=" & mnu, "LON_tInstEnt.PrdID=" & prd, "LON_tInstEnt.AcctID=" & acctID, "TBLCONTROLDEF.HDU_PK_ID=" & pk))
    End Function

    <Fact>
    Public Sub InitPageTakesProductFromMenuAndDatesFromEnvironment()
        ' This menu-to-product row is the only source of the product; Acct gives no PrdID here.
        Sql("INSERT INTO LON_tMnuPrd VALUES ('M02', '11')")
        Dim r = Screen().FnInitPage(Acct("evOprtnTag=N;evScrId=LSDL;evMnuId=M02;evBrId=042"))
        Assert.True(r(0) = "-1", "R: " & Codes(r(1)))
        Assert.Equal("11", Field(r(1), "PrdID"))
        ' The expected 042 comes from evBrId and replaces the 001 the defaults give OprBrID.
        Assert.Equal("042", Field(r(1), "OprBrID"))
        ' BusnsDate is not among Acct's defaults, so the expected 15/12/2026 has to come from the
        ' request environment.
        Assert.Equal("15/12/2026", Field(r(1), "BusnsDate"))
    End Sub

    <Fact>
    Public Sub NewNumbersTheAccountAndFillsRateAndParameters()
        Dim r = Screen().FnFetchFrmDB(Acct("evOprtnTag=N;evScrId=LSDL;evMnuId=M02", "LON_tInstEnt.PrdID=11"))
        Assert.True(r(0) = "-1", "R: " & Codes(r(1)))
        ' With LON_tInstEnt empty, the first number issued is 1.
        Assert.Equal("1", Field(r(1), "AcctID"))
        ' 11.00 is product 11's slab rate; its slab spans 0 to 10000000, which covers the 120000
        ' sanction.
        Assert.Contains("NETROI=""11.00""", Field(r(1), "ROI"))
        Assert.Contains("EFI", Field(r(1), "IntParam"))
    End Sub

    <Fact>
    Public Sub CreateOnDirectMenuWritesApprovedAccount()
        Dim r = Create("LSDL", "11", "M02")
        Assert.True(r(0) = "-1", "R: " & Codes(r(1)))
        ' On M02 the row is written already approved, together with charge 1, product 11's only
        ' charge. P020 must be among the reply codes.
        Assert.Contains("P020", Codes(r(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tInstEnt WHERE PrdID = '11' AND AcctID = '1'"))
        Assert.Equal("1", Sql("SELECT ChargeID FROM LON_tAcctCharges WHERE AcctID = '1'"))
    End Sub

    ''' <summary>
    ''' The first four pairs open one account of each product. LS11, LS14 and LS15 all renew gold
    ''' loan (product 12) account 1.
    ''' </summary>
    Public Shared ReadOnly Groups As New TheoryData(Of String, String) From {{"LSDL", "11"}, {"LSJL", "12"}, {"LSLOD", "13"}, {"LSCCR", "14"}, {"LS11", "12"}, {"LS14", "12"}, {"LS15", "12"}}

    ''' <summary>The account a test creates: a renewal screen renews account 1 into account 2.</summary>
    Private Shared Function NewAcct(ByVal scr As String) As String
        ' Renewal always creates gold loan 1 before renewing it, so on those screens the account
        ' under test is 2.
        Return If(scr.StartsWith("LS1"), "2", "1")
    End Function

    <Theory, MemberData(NameOf(Groups))>
    Public Sub CreateOnApprovalMenuQueuesThenApproveWritesIt(ByVal scr As String, ByVal prd As String)
        Dim r = Create(scr, prd, "M01")
        Assert.True(r(0) = "-1", "R: " & Codes(r(1)))
        ' On M01 the saved row stays at Approved = N until another user approves it.
        Assert.Equal("N", Sql("SELECT Approved FROM LON_tInstEnt WHERE PrdID = @p AND AcctID = @a", "@p", prd, "@a", NewAcct(scr)))
        ' The newest M01 queue entry, by MAX(PkID), is the one just created. Reading it with U
        ' gives the XML the checker sends back.
        Dim u = Fetch(scr, prd, "U", NewAcct(scr), Sql("SELECT MAX(PkID) FROM FRW_tUnAuth WHERE MnuID = 'M01'"), "M01")
        Assert.True(u(0) = "-1", "U: " & Codes(u(1)))
        ' SetTag turns it into A, sent as U2.
        Dim a = Screen().FnSetToDB(SetTag(u(1), "A"), False)
        Assert.True(a(0) = "-1", "A: " & Codes(a(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tInstEnt WHERE PrdID = @p AND AcctID = @a", "@p", prd, "@a", NewAcct(scr)))
    End Sub

    <Fact>
    Public Sub ApprovalOfAccountForNameWithAngleBracketsWritesIt()
        ' The name with angle brackets must pass through the queued XML and come back on approval
        ' exactly as typed, not escaped.
        Sql("UPDATE CUS_tCusMst SET AccountName = 'A<b>' WHERE CusID = 'C1'")
        Sql("UPDATE CUS_tCusDetl SET MemLName = 'A<b>' WHERE CusID = 'C1'")
        Assert.Equal("-1", Create("LSDL", "11", "M01")(0))
        Dim u = Fetch("LSDL", "11", "U", "1", Sql("SELECT MAX(PkID) FROM FRW_tUnAuth WHERE MnuID = 'M01'"), "M01")
        Dim a = Screen().FnSetToDB(SetTag(u(1), "A"), False)
        Assert.True(a(0) = "-1", "A: " & Codes(a(1)))
        ' The SQL string concatenation with || reads both columns in one query, so one Equal
        ' checks the name and the approval together.
        Assert.Equal("A<b>|Y", Sql("SELECT MemLName || '|' || Approved FROM LON_tInstEnt WHERE PrdID = '11' AND AcctID = '1'"))
    End Sub

    <Theory, MemberData(NameOf(Groups))>
    Public Sub RejectKeepsAccountUnapproved(ByVal scr As String, ByVal prd As String)
        ' Create's result is not asserted here; a failed create shows up in the later assertion.
        Create(scr, prd, "M01")
        Dim u = Fetch(scr, prd, "U", NewAcct(scr), Sql("SELECT MAX(PkID) FROM FRW_tUnAuth WHERE MnuID = 'M01'"), "M01")
        Dim r = Screen().FnSetToDB(SetTag(u(1), "R"), False)
        Assert.True(r(0) = "-1", "R: " & Codes(r(1)))
        ' Reject leaves the row in place and marks SendToEdit with R.
        Assert.Equal("R", Sql("SELECT SendToEdit FROM LON_tInstEnt WHERE PrdID = @p AND AcctID = @a", "@p", prd, "@a", NewAcct(scr)))
    End Sub

    <Theory, MemberData(NameOf(Groups))>
    Public Sub CreateViewModifyHistory(ByVal scr As String, ByVal prd As String)
        Assert.Equal("-1", Create(scr, prd, "M02")(0))
        ' Only a loan against deposit marks a lien, only a gold loan keeps items.
        Assert.Equal(If(prd = "13", "1", "0"), Sql("SELECT COUNT(*) FROM SAM_tLienRefDet"))
        Assert.Equal(If(prd = "12", "2", "0"), Sql("SELECT COUNT(*) FROM LON_tJLDetl WHERE AcctID = @a", "@a", NewAcct(scr)))
        Dim v = Fetch(scr, prd, "V", NewAcct(scr))
        Assert.True(v(0) = "-1", "V: " & Codes(v(1)))
        ' In the view, DAcctID carries the customer's name.
        Assert.Equal("Asha Rao", Field(v(1), "DAcctID"))
        ' The amount as created, 120000 from the defaults, is kept to compare with the history row
        ' later.
        Dim created As String = Field(v(1), "SanctionAmt")
        Dim m = Fetch(scr, prd, "M", NewAcct(scr))
        Assert.Equal("-1", m(0))
        Dim doc As New XmlDocument
        doc.LoadXml(SetTag(m(1), "MC"))
        ' The modify reply goes back as MC with only SanctionAmt changed.
        doc.SelectSingleNode("//LON_tInstEnt/SanctionAmt").InnerText = "150000"
        Dim mc = Screen().FnSetToDB(doc.OuterXml, False)
        Assert.True(mc(0) = "-1", "MC: " & Codes(mc(1)))
        Assert.Equal("150000", Sql("SELECT SanctionAmt FROM LON_tInstEnt WHERE PrdID = @p AND AcctID = @a", "@p", prd, "@a", NewAcct(scr)))
        ' MIN(HistID) is the account's oldest history row, and the test expects it to hold the
        ' amount from before the change.
        Dim h = Fetch(scr, prd, "H", NewAcct(scr), Sql("SELECT MIN(HistID) FROM LON_tInstEnt_H WHERE AcctID = @a", "@a", NewAcct(scr)))
        Assert.Equal("-1", h(0))
        Assert.Equal(created, Field(h(1), "SanctionAmt"))
    End Sub

    ''' <summary>A change of the approved demand loan 1 (SanctionAmt 300000) through the menu, as the front end sends it after fetch M.</summary>
    Private Function Change(ByVal mnu As String, Optional ByVal at As String = "2026-12-15 10:00:00") As String()
        ' The loan is created on M02 before the change, so it is approved whatever menu the change
        ' uses.
        Assert.Equal("-1", Create("LSDL", "11", "M02")(0))
        Dim doc As New XmlDocument
        ' The modify fetch and the save use the same menu, so an M01 change goes to the approval
        ' queue instead of the row.
        doc.LoadXml(SetTag(Fetch("LSDL", "11", "M", "1", "", mnu)(1), "MC"))
        doc.SelectSingleNode("//LON_tInstEnt/SanctionAmt").InnerText = "300000"
        ' evDateTime is the moment of the change, which the stamp tests compare with LstModDt.
        doc.SelectSingleNode("//evDateTime").InnerText = at
        Return Screen().FnSetToDB(doc.OuterXml, False)
    End Function

    ''' <summary>The checker's answer (A or R, by another user) to the account's latest entry waiting on M01, opened with U.</summary>
    Private Function Decide(ByVal scr As String, ByVal prd As String, ByVal acctID As String, ByVal tag As String) As String()
        ' The newest M01 entry must be the one for acctID, so each test queues just one entry
        ' before deciding.
        Dim u = Fetch(scr, prd, "U", acctID, Sql("SELECT MAX(PkID) FROM FRW_tUnAuth WHERE MnuID = 'M01'"), "M01")
        Return Screen().FnSetToDB(SetTag(u(1), tag), False)
    End Function

    <Fact>
    Public Sub ChangeOnApprovalMenuLeavesAccountAsItIsAndRejectKeepsIt()
        Assert.Equal("-1", Change("M01")(0))
        ' The queued change leaves 120000 in the row, with SendToEdit reading Y while it waits.
        Assert.Equal("120000|Y", Sql("SELECT SanctionAmt || '|' || SendToEdit FROM LON_tInstEnt WHERE PrdID = '11' AND AcctID = '1'"))
        Assert.Equal("-1", Decide("LSDL", "11", "1", "R")(0))
        ' Rejecting the queued change leaves the original amount.
        Assert.Equal("120000", Sql("SELECT SanctionAmt FROM LON_tInstEnt WHERE PrdID = '11' AND AcctID = '1'"))
    End Sub

    <Theory>
    <InlineData("M01")>
    <InlineData("M02")>
    Public Sub ChangeIsStampedWithItsOwnTimeNotTheAccountsApproval(ByVal mnu As String)
        Assert.Equal("-1", Change(mnu, "2026-12-16 13:00:00")(0))
        ' On both menus the stamp is the maker U1 with the change's own evDateTime, whether the
        ' save writes at once or waits for approval.
        Assert.Equal("U1|2026-12-16 13:00:00", Sql("SELECT LstModBy || '|' || LstModDt FROM LON_tInstEnt WHERE PrdID = '11' AND AcctID = '1'"))
    End Sub

    <Fact>
    Public Sub ChangeKeepsTheAccountsCharges()
        Assert.Equal("-1", Change("M02")(0))
        ' A change that sends the charges as fetched must leave exactly one row for charge 1; a
        ' duplicate would read "1,1".
        Assert.Equal("1", Sql("SELECT GROUP_CONCAT(ChargeID) FROM LON_tAcctCharges WHERE PrdID = '11' AND AcctID = '1'"))
    End Sub

    <Fact>
    Public Sub ChangeWritesTheChargesItCarries()
        Assert.Equal("-1", Create("LSDL", "11", "M02")(0))
        ' Charge 2 is added to the product only after the account exists, so the account holds
        ' only charge 1 until the change lists both.
        Sql("INSERT INTO LON_tPrdCharge VALUES ('11', '2', 1, 100)")
        Dim doc As New XmlDocument
        doc.LoadXml(SetTag(Fetch("LSDL", "11", "M", "1")(1), "MC"))
        ' Several charge IDs travel in one field joined by '|', and each must become its own row.
        doc.SelectSingleNode("//LON_tAcctCharges/ChargeID").InnerText = "1|2"
        Assert.Equal("-1", Screen().FnSetToDB(doc.OuterXml, False)(0))
        ' The inner ORDER BY sorts the rows before GROUP_CONCAT joins them, so the expected text
        ' is "1,2".
        Assert.Equal("1,2", Sql("SELECT GROUP_CONCAT(ChargeID) FROM (SELECT ChargeID FROM LON_tAcctCharges WHERE PrdID = '11' AND AcctID = '1' ORDER BY ChargeID)"))
    End Sub

    <Fact>
    Public Sub ApprovalOfChangeStampsAccountWithItsMaker()
        Assert.Equal("-1", Change("M01")(0))
        Assert.Equal("-1", Decide("LSDL", "11", "1", "A")(0))
        ' The row takes the new 300000 but keeps the maker U1 and the time set in Change, not the
        ' approver U2 or the approval moment.
        Assert.Equal("300000|U1|2026-12-15 10:00:00", Sql("SELECT SanctionAmt || '|' || LstModBy || '|' || LstModDt FROM LON_tInstEnt WHERE PrdID = '11' AND AcctID = '1'"))
    End Sub

    <Theory, MemberData(NameOf(Groups))>
    Public Sub DraftIsSavedOpenedUpdatedAndCreated(ByVal scr As String, ByVal prd As String)
        ' NF stores the opened new account as a draft in FRW_tDraft instead of creating it.
        Dim nf = Screen().FnSetToDB(SetTag(Opened(scr, prd, "M02"), "NF"), False)
        Assert.Equal("-1", nf(0))
        ' MAX(PkID) is the draft just saved; its key is reused for every later G fetch.
        Dim pk As String = Sql("SELECT MAX(PkID) FROM FRW_tDraft")
        Dim g = Fetch(scr, prd, "G", NewAcct(scr), pk)
        Assert.Equal("-1", g(0))
        Dim doc As New XmlDocument
        ' GF writes the edited draft back under the same key.
        doc.LoadXml(SetTag(g(1), "GF"))
        doc.SelectSingleNode("//LON_tInstEnt/SanctionAmt").InnerText = "110000"
        Assert.Equal("-1", Screen().FnSetToDB(doc.OuterXml, False)(0))
        g = Fetch(scr, prd, "G", NewAcct(scr), pk)
        Assert.Equal("110000", Field(g(1), "SanctionAmt"))
        ' GC creates the account from the draft. Afterwards no draft is left and exactly one row
        ' exists for the account.
        Dim gc = Screen().FnSetToDB(SetTag(g(1), "GC"), False)
        Assert.Equal("-1", gc(0))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tInstEnt WHERE AcctID = @a", "@a", NewAcct(scr)))
    End Sub

    <Theory, MemberData(NameOf(Groups))>
    Public Sub DeleteRemovesUnapprovedAccount(ByVal scr As String, ByVal prd As String)
        Create(scr, prd, "M01")
        Dim u = Fetch(scr, prd, "U", NewAcct(scr), Sql("SELECT MAX(PkID) FROM FRW_tUnAuth WHERE MnuID = 'M01'"), "M01")
        ' D is sent with the queue entry's XML and removes the still unapproved row.
        Dim d = Screen().FnDeleteFrmDB(SetTag(u(1), "D"))
        Assert.True(d(0) = "-1", "D: " & Codes(d(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tInstEnt WHERE AcctID = @a", "@a", NewAcct(scr)))
    End Sub

    <Fact>
    Public Sub DeleteOfAccountDeletedAlreadyAnswersFailure()
        Create("LSDL", "11", "M01")
        Dim u = Fetch("LSDL", "11", "U", "1", Sql("SELECT MAX(PkID) FROM FRW_tUnAuth WHERE MnuID = 'M01'"), "M01")
        Assert.Equal("-1", Screen().FnDeleteFrmDB(SetTag(u(1), "D"))(0))
        ' The same XML is sent a second time for a row that no longer exists.
        Dim d = Screen().FnDeleteFrmDB(SetTag(u(1), "D"))
        Assert.Equal("0", d(0))
        ' The second delete answers '0' and its only code is V023.
        Assert.Equal("V023", Codes(d(1)))
    End Sub

    ''' <summary>A UI event on the opened new account fills or changes its field: setVal ("Table/Col=Value") first gives the input it needs or blanks or alters that field.</summary>
    <Theory>
    <InlineData("LSDL", "11", "TXTCusID", "TextChanged", "LON_tInstEnt/MemLName=", "MemLName", "Asha Rao")>
    <InlineData("LSJL", "12", "TTCSanctionAmt", "TextChanged", "LON_tInstEnt/TotEligibleAmt=200000", "AppraiserFee", "600.00")>
    <InlineData("LSJL", "12", "CBOJLOptionChg", "SelectedIndexChanged", "LON_tInstEnt/JLOptionChg=Indi", "CTLID", "TTNGrWt")>
    <InlineData("LSJL", "12", "CHKAcctLevelAdd", "CheckedChanged", "LON_tInstEnt/AcctLevelAdd=Y", "AddressRdOnly", "N")>
    <InlineData("LSCCR", "14", "CHKAcctLevelAdd", "CheckedChanged", "LON_tInstEnt/AcctLevelAdd=Y", "AddressRdOnly", "N")>
    <InlineData("LSLOD", "13", "CHKAcctLevelAdd", "CheckedChanged", "LON_tInstEnt/AcctLevelAdd=Y", "AddressRdOnly", "N")>
    <InlineData("LSJL", "12", "BTNInterestRate", "ServerClick", "TBLCONTROL/ROI=", "ROI", "NETROI=""9.00""")>
    <InlineData("LSDL", "11", "BTNInterestRate", "ServerClick", "TBLCONTROL/ROI=", "ROI", "NETROI=""11.00""")>
    <InlineData("LSLOD", "13", "BTNInterestRate", "ServerClick", "TBLCONTROL/ROI=", "ROI", "NETROI=""9.00""")>
    <InlineData("LSJL", "12", "BTNInterestParameter", "ServerClick", "", "evOMSplValue", "/Includes/IntParam.aspx")>
    <InlineData("LSCCR", "14", "BTNInterestParameter", "ServerClick", "", "evOMSplValue", "/Includes/IntParam.aspx")>
    <InlineData("LSLOD", "13", "BTNInterestParameter", "ServerClick", "", "evOMSplValue", "/Includes/IntParam.aspx")>
    <InlineData("LSJL", "12", "BTNADDRESS", "ServerClick", "", "evOMSplValue", "/Includes/UL_Address.aspx")>
    <InlineData("LSDL", "11", "BTNADDRESS", "ServerClick", "", "evOMSplValue", "/Includes/UL_Address.aspx")>
    <InlineData("LSLOD", "13", "BTNADDRESS", "ServerClick", "", "evOMSplValue", "/Includes/UL_Address.aspx")>
    <InlineData("LSLOD", "13", "TXTAcctID_SAM_tLienRefDet", "TextChanged", "LON_tInstEnt/TotEligibleAmt=200000", "TotEligibleAmt", "96300")>
    <InlineData("LSJL", "12", "BTNHIDDEN", "ServerClick", "LON_tInstEnt/JLOptionChg=Indi", "CTLID", "TTNTotGrWt")>
    <InlineData("LSLOD", "13", "BTNHIDDEN", "ServerClick", "SAM_tLienRefDet/DPrdID_SAM_tLienRefDet=", "DPrdID_SAM_tLienRefDet", "Fixed deposit")>
    Public Sub UIEventFillsItsField(ByVal scr As String, ByVal prd As String, ByVal ctrl As String, ByVal evt As String, ByVal setVal As String, ByVal fld As String, ByVal expected As String)
        Dim doc As New XmlDocument
        doc.LoadXml(Opened(scr, prd, "M02"))
        ' Everything before the first '=' is the path under //DATA and everything after it is the
        ' value. An empty value blanks the field so the event must fill it again, as MemLName is
        ' blanked for TXTCusID.
        If setVal <> "" Then doc.SelectSingleNode("//DATA/" & setVal.Split("="c)(0)).InnerText = setVal.Split("="c, 2)(1)
        ' Worked numbers for the cases above. The gold loan fee is 0.5% of 120000 = 600.00. The
        ' deposit's eligible amount 96300 equals 90% of 100000 with its 7% added (107000). The
        ' loan against deposit's NETROI 9.00 is 7 + 2.
        Dim r = Screen().FnCallFrmUIEvent(doc.OuterXml, ctrl, evt)
        Assert.True(r(0) = "-1", Codes(r(1)))
        ' Contains, not Equal, because fields such as ROI hold an XML fragment with NETROI among
        ' other attributes.
        Assert.Contains(expected, Field(r(1), fld))
    End Sub

    <Fact>
    Public Sub GoldLoanAboveEligibleAmountIsRefused()
        ' The request goes straight to the event with no fetch N first. TotEligibleAmt 71250 is
        ' below the 120000 sanction.
        Dim r = Screen().FnCallFrmUIEvent(Acct("evOprtnTag=N;evScrId=LSJL;evMnuId=M02", "LON_tInstEnt.PrdID=12", "LON_tInstEnt.TotEligibleAmt=71250"), "TTCSanctionAmt", "TextChanged")
        Assert.Equal("0", r(0))
        Assert.Equal("V007", Codes(r(1)))
        ' Although the event answers '0' with V007, the reply still carries the computed 600.00
        ' fee.
        Assert.Equal("600.00", Field(r(1), "AppraiserFee"))
    End Sub

    ''' <summary>
    ''' The renewal screens alone, for tests that need gold loan 1 to exist first.
    ''' </summary>
    Public Shared ReadOnly Renewals As New TheoryData(Of String) From {"LS11", "LS14", "LS15"}

    ''' <summary>An approved gold loan (account 1), then the renewal screen opened on it (N), which numbers the new account.</summary>
    Private Function Renewal(ByVal scr As String, ByVal mnu As String) As String
        ' Account 1 is always created on M02, so it is approved before renewal; only the renewal
        ' itself follows mnu.
        Assert.Equal("-1", Create("LSJL", "12", "M02")(0))
        ' Naming AcctID=1 with tag N on a renewal screen opens account 1 for renewal, and the
        ' reply carries the number of the new account.
        Dim n = Screen().FnFetchFrmDB(Acct("evOprtnTag=N;evScrId=" & scr & ";evMnuId=" & mnu, "LON_tInstEnt.PrdID=12", "LON_tInstEnt.AcctID=1"))
        Assert.True(n(0) = "-1", Codes(n(1)))
        Return n(1)
    End Function

    <Theory, MemberData(NameOf(Renewals))>
    Public Sub RenewalOnDirectMenuOpensNewAccountAndClosesOld(ByVal scr As String)
        Dim n As String = Renewal(scr, "M02")
        Assert.Equal("2", Field(n, "NewAccountID"))
        Dim r = Screen().FnSetToDB(SetTag(n, "NC"), False)
        Assert.True(r(0) = "-1", Codes(r(1)))
        ' Saved with NC on M02, account 2 points back to account 1 through OldAcctID.
        Assert.Equal("1", Sql("SELECT OldAcctID FROM LON_tInstEnt WHERE AcctID = '2'"))
    End Sub

    <Fact>
    Public Sub RenewalOfStoredGoldLoanWithChargesIssuesIdsOfItsOwn()
        Assert.Equal("-1", Create("LSJL", "12", "M02")(0))
        ' Queue rows are emptied and a charge row is written straight into LON_tAcctCharges, so
        ' account 1 is renewed with a stored charge that no screen call made.
        Sql("DELETE FROM FRW_tUnAuth")
        Sql("INSERT INTO LON_tAcctCharges (BrID, PrdID, AcctID, ChargeID) VALUES ('001', '12', '1', '1')")
        Dim n = Screen().FnFetchFrmDB(Acct("evOprtnTag=N;evScrId=LS11;evMnuId=M02", "LON_tInstEnt.PrdID=12", "LON_tInstEnt.AcctID=1"))
        Assert.True(n(0) = "-1", Codes(n(1)))
        Assert.Equal("-1", Screen().FnSetToDB(SetTag(n(1), "NC"), False)(0))
        ' DISTINCT collapses the item rows, so "2" means every item of account 2 carries Coll_ID
        ' 2.
        Assert.Equal("2", Sql("SELECT GROUP_CONCAT(DISTINCT Coll_ID) FROM LON_tJLDetl WHERE AcctID = '2'"))
    End Sub

    <Theory, MemberData(NameOf(Renewals))>
    Public Sub RenewalOnApprovalMenuIsApproved(ByVal scr As String)
        Dim r = Screen().FnSetToDB(SetTag(Renewal(scr, "M01"), "NC"), False)
        Assert.True(r(0) = "-1", Codes(r(1)))
        Dim u = Fetch(scr, "12", "U", "2", Sql("SELECT MAX(PkID) FROM FRW_tUnAuth WHERE MnuID = 'M01'"), "M01")
        Assert.True(u(0) = "-1", Codes(u(1)))
        Dim a = Screen().FnSetToDB(SetTag(u(1), "A"), False)
        Assert.True(a(0) = "-1", Codes(a(1)))
        Assert.Equal("Y", Sql("SELECT Approved FROM LON_tInstEnt WHERE AcctID = '2'"))
        ' Approving the renewal approves account 2 and gives old account 1 the status C.
        Assert.Equal("C", Sql("SELECT AccStatus FROM LON_tInstEnt WHERE AcctID = '1'"))
    End Sub

    <Fact>
    Public Sub RenewalApprovalClosesTheOpenedAccountAndDemandsIt()
        Dim n As String = Renewal("LS11", "M01")
        Assert.Equal("1", Field(n, "OldAcctID"))
        Assert.Equal("-1", Screen().FnSetToDB(SetTag(n, "NC"), False)(0))
        Assert.Equal("-1", Decide("LS11", "12", "2", "A")(0))
        ' The scalar subqueries put three facts in one string. Account 2's OldAcctID is 1, account
        ' 1's status is C, and LON_tDemand holds a row for account 1.
        Assert.Equal("1|C|1", Sql("SELECT OldAcctID || '|' || (SELECT AccStatus FROM LON_tInstEnt WHERE AcctID = '1') || '|' || (SELECT AcctID FROM LON_tDemand) FROM LON_tInstEnt WHERE AcctID = '2'"))
    End Sub

    <Fact>
    Public Sub GoldLoanItemsCarryTheAccountsFlagsAfterApproval()
        Create("LSJL", "12", "M01")
        Assert.Equal("-1", Decide("LSJL", "12", "1", "A")(0))
        ' DISTINCT reduces all item rows to a single pair only when they agree: every item
        ' approved Y with SENDTOEDIT N.
        Assert.Equal("Y|N", Sql("SELECT GROUP_CONCAT(DISTINCT APPROVE || '|' || SENDTOEDIT) FROM LON_tJLDetl WHERE AcctID = '1'"))
    End Sub

    <Fact>
    Public Sub RenewalOfAccountWithOverdueDemandIsRefused()
        Dim n As String = Renewal("LS11", "M02")
        ' The demand of 500, unpaid and dated 2026-12-01, is inserted after the renewal fetch, so
        ' only the save can see it.
        Sql("INSERT INTO LON_tDemand (BrID, PrdID, AcctID, DemandDt, DemandAmt, PaidAmt, OptnTypeID, Purpose) VALUES ('001', '12', '1', '2026-12-01', 500, 0, '65', 'Collection')")
        Dim r = Screen().FnSetToDB(SetTag(n, "NC"), False)
        Assert.Equal("0", r(0))
        Assert.Contains("V297", Codes(r(1)))
        ' With the demand in place the save answers '0' with V297, and account 2 is not written.
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tInstEnt WHERE AcctID = '2'"))
    End Sub

    <Fact>
    Public Sub ItemsAddedToGoldLoanWithOneItemAreNumberedAfterIt()
        Dim doc As New XmlDocument
        doc.LoadXml(SetTag(Opened("LSJL", "12", "M02"), "NC"))
        ' The gold loan is created with the Chain item only, so its stored grid has a single item.
        doc.SelectSingleNode("//TBLCONTROL/JLDetlGrid_GrdXml").InnerText = "<NewDataSet><ITEMDET SeqNo=""1"" Coll_ID="""" ItemDesc=""Chain"" NoOfItems=""1"" GrossWt=""12"" NetWt=""11"" ItemValue=""55000"" GrdRecStatus="""" /></NewDataSet>"
        Assert.Equal("-1", Screen().FnSetToDB(doc.OuterXml, False)(0))
        doc.LoadXml(SetTag(Fetch("LSJL", "12", "M", "1")(1), "MC"))
        Dim grid As New XmlDocument
        grid.LoadXml(doc.SelectSingleNode("//TBLCONTROL/JLDetlGrid_GrdXml").InnerText)
        For Each desc As String In {"Ring", "Bangle"}
            ' Each added item is a clone of the first, keeping its other attributes, with a blank
            ' SeqNo and a new description.
            Dim item = CType(grid.DocumentElement.AppendChild(grid.DocumentElement.FirstChild.Clone()), XmlElement)
            item.SetAttribute("SeqNo", " ")
            item.SetAttribute("ItemDesc", desc)
        Next
        ' The grid is written back as the element's text, just as it was read with InnerText.
        doc.SelectSingleNode("//TBLCONTROL/JLDetlGrid_GrdXml").InnerText = grid.OuterXml
        Dim mc = Screen().FnSetToDB(doc.OuterXml, False)
        Assert.True(mc(0) = "-1", "MC: " & Codes(mc(1)))
        ' ORDER BY rowid reads the items in insertion order, and the new items are expected to be
        ' numbered 2 and 3 after the existing 1.
        Assert.Equal("Chain:1,Ring:2,Bangle:3", Sql("SELECT GROUP_CONCAT(ItemDesc || ':' || SeqNo) FROM (SELECT ItemDesc, SeqNo FROM LON_tJLDetl WHERE AcctID = '1' ORDER BY rowid)"))
    End Sub

    <Theory, MemberData(NameOf(Groups))>
    Public Sub InitPageFillsGroupDefaults(ByVal scr As String, ByVal prd As String)
        Sql("INSERT INTO LON_tMnuPrd VALUES ('M02', @p)", "@p", prd)
        Dim r = Screen().FnInitPage(Acct("evOprtnTag=N;evScrId=" & scr & ";evMnuId=M02;evBrId=042"))
        Assert.Equal("-1", r(0))
        Assert.Equal(prd, Field(r(1), "PrdID"))
        Assert.Equal("042", Field(r(1), "OprBrID"))
        ' The market rate 5000 from LON_tJLRate is filled only for the gold loan.
        Assert.Equal(If(prd = "12", "5000", ""), Field(r(1), "JLMrktRate"))
        ' The lien branch takes the operating branch 042 for a loan against deposit and keeps the
        ' default 001 otherwise.
        Assert.Equal(If(prd = "13", "042", "001"), Field(r(1), "BrID_SAM_tLienRefDet"))
    End Sub

    <Fact>
    Public Sub PrintWritesTheApplicationOfTheAccount()
        Assert.Equal("-1", Create("LSJL", "12", "M02")(0))
        Dim r = Screen().FnSetToDB(Acct("evOprtnTag=P;evScrId=LSJL", "LON_tInstEnt.PrdID=12", "LON_tInstEnt.AcctID=1"), False)
        Assert.Equal("-1", r(0))
        ' P answers with a URL naming a written file, read here as lines of comma-separated text.
        Dim lines() As String = File.ReadAllLines(Field(r(1), "URL"))
        Assert.Equal(2, lines.Length)
        ' The second line belongs to the account. It starts with branch, product, account,
        ' customer, name, sanction date and amount.
        Assert.StartsWith("001,12,1,C1,Asha Rao,15/12/2026,120000", lines(1))
        Assert.EndsWith(",U1", lines(1))
    End Sub

    <Fact>
    Public Sub ROIForLODAddsDeviationToDepositRate()
        Dim doc As New XmlDocument
        doc.LoadXml(Acct("evOprtnTag=N;evScrId=LSLOD", "LON_tInstEnt.PrdID=13"))
        ' The request's DATA element becomes a DataSet so FnROIForLOD can be called directly,
        ' without a screen event.
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(doc.SelectSingleNode("//DATA").OuterXml)
        Dim r As DataSet = Screen().FnROIForLOD(Nothing, "N", ds)
        ' ROI in row 0 of TBLCONTROL is the deposit's 7 plus the 2 from product 13's parameters.
        Assert.Contains("NETROI=""9.00""", CStr(r.Tables("TBLCONTROL").Rows(0)("ROI")))
    End Sub

    <Fact>
    Public Sub ViewOfLoanAgainstDepositShowsItsRate()
        Assert.Equal("-1", Create("LSLOD", "13", "M02")(0))
        Dim v = Fetch("LSLOD", "13", "V", "1")
        Assert.True(v(0) = "-1", "V: " & Codes(v(1)))
        Dim doc As New XmlDocument
        doc.LoadXml(v(1))
        ' A view of the created loan against deposit is expected to show the same 9.00, read
        ' straight from the reply's ROI.
        Assert.Contains("NETROI=""9.00""", doc.SelectSingleNode("//TBLCONTROL/ROI").InnerText)
    End Sub

    <Fact>
    Public Sub ChangeOfLoanAgainstDepositWithoutChargesLoadsItsDeposit()
        Assert.Equal("-1", Create("LSLOD", "13", "M02")(0))
        ' With the account's charges removed, the modify fetch must still fill the deposit grid
        ' with D1.
        Sql("DELETE FROM LON_tAcctCharges")
        Dim m = Fetch("LSLOD", "13", "M", "1")
        Assert.True(m(0) = "-1", "M: " & Codes(m(1)))
        Assert.Contains("AcctID_SAM_tLienRefDet=""D1""", Field(m(1), "LODGrid_GrdXml"))
    End Sub

    <Fact>
    Public Sub ChangeOfLoanAgainstDepositWaitingInAnotherBranchTellsP009()
        Assert.Equal("-1", Create("LSLOD", "13", "M02")(0))
        ' The entry's ScrMVal '001|13|1' matches the loan's branch, product and account, but its
        ' BrID is 002.
        Sql("INSERT INTO FRW_tUnAuth (MnuID, ScrMVal, BrID, ScrXml, CrtdBy, CrtdDt, Status) VALUES ('M02', '001|13|1', '002', '<x/>', 'U3', '2026-12-15 09:00:00', 'P')")
        Dim m = Fetch("LSLOD", "13", "M", "1")
        Assert.Equal("0", m(0))
        ' A modify fetch of that account then answers '0' with P009 as its only code.
        Assert.Equal("P009", Codes(m(1)))
    End Sub

    <Fact>
    Public Sub LienIDsAreIssuedInTurn()
        Assert.Equal("1", Screen().FuncGenLienID(Nothing, "LienID"))
        ' Successive calls on separate screen objects issue 1 then 2, so the counter lives in the
        ' database, not the object.
        Assert.Equal("2", Screen().FuncGenLienID(Nothing, "LienID"))
    End Sub

    <Fact>
    Public Sub CashCreditRepaymentIsEqualInstallmentAtItsRate()
        Dim n = Screen().FnFetchFrmDB(Acct("evOprtnTag=N;evScrId=LSCCR;evMnuId=M02", "LON_tInstEnt.PrdID=14"))
        Dim r = Screen().FnCallFrmUIEvent(n(1), "BTNRepaymentCalc", "ServerClick")
        Assert.Equal("-1", r(0))
        ' 120000 at product 14's 12% over 12 monthly instalments gives 10661.85. The base is the
        ' sanction amount, not the LnAmt of 100000.
        Assert.Equal("10661.85", Field(r(1), "InstallmentAmount"))
    End Sub

    <Fact>
    Public Sub CreateForInactiveCustomerIsRefused()
        Dim n = Screen().FnFetchFrmDB(Acct("evOprtnTag=N;evScrId=LSDL;evMnuId=M02", "LON_tInstEnt.PrdID=11", "LON_tInstEnt.CusID=C2"))
        ' The account is opened for C2, whose detail row ends in 'I'.
        Dim r = Screen().FnSetToDB(SetTag(n(1), "NC"), False)
        Assert.Equal("1", r(0))
        Assert.Equal("P023", Codes(r(1)))
        ' The save answers '1' with P023 and writes no account row.
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM LON_tInstEnt"))
    End Sub

    <Fact>
    Public Sub CreateWithoutSanctionedAmountIsRefused()
        Dim n = Screen().FnFetchFrmDB(Acct("evOprtnTag=N;evScrId=LSDL;evMnuId=M02", "LON_tInstEnt.PrdID=11"))
        Dim doc As New XmlDocument
        doc.LoadXml(SetTag(n(1), "NC"))
        ' The amount is zeroed after SetTag, so it is the only thing that differs from a valid
        ' create.
        doc.SelectSingleNode("//LON_tInstEnt/SanctionAmt").InnerText = "0"
        Dim r = Screen().FnSetToDB(doc.OuterXml, False)
        Assert.Equal("0", r(0))
        Assert.Equal("V017", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub RepaymentCalculationGivesEqualInstallment()
        Dim n = Screen().FnFetchFrmDB(Acct("evOprtnTag=N;evScrId=LSDL;evMnuId=M02", "LON_tInstEnt.PrdID=11"))
        Dim r = Screen().FnCallFrmUIEvent(n(1), "BTNRepaymentCalc", "ServerClick")
        Assert.True(r(0) = "-1", "R: " & Codes(r(1)))
        ' With r = 0.11/12, 120000 × r / (1 − (1 + r)^−12) is 10605.80, which the reply shows as
        ' 10605.8.
        Assert.Equal("10605.8", Field(r(1), "InstallmentAmount"))
    End Sub

    <Fact>
    Public Sub RepaymentScheduleListsEveryInstallment()
        Dim n = Screen().FnFetchFrmDB(Acct("evOprtnTag=N;evScrId=LSDL;evMnuId=M02", "LON_tInstEnt.PrdID=11"))
        Dim r = Screen().FnCallFrmUIEvent(n(1), "BTNRepaymentSch", "ServerClick")
        Assert.True(r(0) = "-1", "R: " & Codes(r(1)))
        ' Splitting on the row tag gives one piece more than the number of rows, so this expects
        ' 12 rows, one for each month of the tenure.
        Assert.Equal(12, Field(r(1), "RepayTemp").Split("<RPYLIST>").Length - 1)
    End Sub

    <Fact>
    Public Sub RepaymentScheduleReadsDatesDayFirst()
        Dim n = Screen().FnFetchFrmDB(Acct("evOprtnTag=N;evScrId=LSDL;evMnuId=M02", "LON_tInstEnt.PrdID=11", "LON_tInstEnt.RepayStDt=15/02/2027"))
        Dim r = Screen().FnCallFrmUIEvent(n(1), "BTNRepaymentSch", "ServerClick")
        Assert.True(r(0) = "-1", "R: " & Codes(r(1)))
        ' RepayStDt 15/02/2027 is only valid read day first, and the first row falls due on
        ' 01/02/2027.
        Assert.StartsWith("<NewDataSet><RPYLIST><InstNo>1</InstNo><DueDate>01/02/2027</DueDate>", Field(r(1), "RepayTemp"))
    End Sub

    <Fact>
    Public Sub CustomerLookupFillsNameAndAddress()
        ' MemLName is sent blank, so the lookup has to fill it from the customer rows.
        Dim r = Screen().FnCallFrmUIEvent(Acct("evOprtnTag=N;evScrId=LSJL;evMnuId=M02", "LON_tInstEnt.PrdID=12", "LON_tInstEnt.MemLName="), "TXTCusID", "TextChanged")
        Assert.True(r(0) = "-1", "R: " & Codes(r(1)))
        Assert.Equal("Asha Rao", Field(r(1), "MemLName"))
        ' The address text is the approved SAM_tAddDetl row of C1.
        Assert.Contains("12 Main Road", Field(r(1), "AddressHdn"))
    End Sub

    <Fact>
    Public Sub ListItemsOfProductCharges()
        Dim r = Screen().FnRtnListItem("AChrg", Acct("evOprtnTag=N;evScrId=LSDL", "LON_tInstEnt.PrdID=11"))
        ' AChrg lists product 11's charges, and charge 1 must appear as an ItemCode.
        Assert.Contains("<ItemCode>1</ItemCode>", r)
    End Sub

    <Fact>
    Public Sub AppraiserFeeIsShareOfAmountAtLeastMinimum()
        ' Product 11's charge 1 holds 1 and 100. 1% of 120000 is 1200.00, while 1% of 5000 is only
        ' 50, below 100, so the fee is 100.00.
        Assert.Equal("1200.00", Screen().FnAppraiserFeeCalc(Nothing, "11", "1", 120000))
        Assert.Equal("100.00", Screen().FnAppraiserFeeCalc(Nothing, "11", "1", 5000))
    End Sub

    <Fact>
    Public Sub RepaymentDatasetHoldsInputs()
        ' The dataset is expected to hold its inputs as given: loan amount 1000 and frequency M.
        Dim x = Screen().FnFormRpyDataset(1000, 1, 0, 0, 10, "M", "01/01/2027")
        Assert.Equal("1000", Field(x, "LoanAmount"))
        Assert.Equal("M", Field(x, "Freq"))
    End Sub

    <Fact>
    Public Sub GenCodeIssuesNumbersInTurn()
        ' LNDL is product 11's code from LON_tPrdParam, used at branch 001.
        Dim om = Screen()
        Assert.Equal("1", om.FuncGenCode(Nothing, "LNDL", "001"))
        Assert.Equal("1", CStr(om.FuncGenCodeChk(Nothing, "1", "LNDL", "001")))
        Assert.Equal("2", CStr(om.FuncGenCodeChk(Nothing, "1", "LNDL", "001")))
        ' The expected sequence 1, 1, 2, 3 means FuncGenCode and FuncGenCodeChk draw on one
        ' counter for this code and branch. GenCodeChk given 1 first answers 1, then 2, and the
        ' next GenCode gives 3.
        Assert.Equal("3", om.FuncGenCode(Nothing, "LNDL", "001"))
    End Sub
End Class
