Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Entry, EntryTable and ValueField let the AcctEntryTest tests run against this screen.
''' </summary>
Public Class FAM_AMCTests
    Inherits AcctEntryTest

    Protected Overrides Function Screen() As Object
        Return New OM_FAM_AMC With {.ScrXmlSchema = "SAM_tFAMAMC.xml", .ScrXmlCaption = "SAM_tERT_Caption.xml"}
    End Function

    ''' <summary>
    ''' Defaults give amount 5000, percent 5, a start inside the end date and blank Remarks, which
    ''' makes a valid create.
    ''' </summary>
    Private Shared Function Amc(Optional ByVal acct As String = "A1", Optional ByVal amount As String = "5000", Optional ByVal start As String = "2026-01-01",
                                Optional ByVal percent As String = "5", Optional ByVal pk As String = "") As String()()
        Return {New String() {"SAM_tERT", "BrID=001", "PrdID=P1", "AcctID=" & acct, "Assetname=", "Dateofpur=", "OCP=", "warranenddate=2025-12-31", "Amcstdate=" & start,
                    "Amcendate=2026-12-31", "Amcamount=" & amount, "Roapproval=RO-7", "Percent=" & percent, "Remarks=", "AssetCode=", "SecAmtChk=N", "SecPercentLBound=", "SecPercentUBound="},
                New String() {"TBLCONTROL", "OprBrID=001"}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}, New String() {"TBLOMTASK", "TaskName="}}
    End Function

    Protected Overrides Function Entry(ByVal acct As String, ByVal pk As String, Optional ByVal value As String = Nothing) As String()()
        ' A Nothing value falls back to the 5000 amount.
        Return Amc(acct, If(value, "5000"), pk:=pk)
    End Function

    Protected Overrides ReadOnly Property EntryTable As String = "LON_tFAMAMC"

    Protected Overrides ReadOnly Property ValueField As String = "Amcamount"

    Public Sub New()
        ' The constructor seeds the asset for A1 before each test; the other accounts have none.
        Sql("INSERT INTO LON_tFAMAsset VALUES ('001', 'A1', 'Generator', '2024-03-01', '250000')")
    End Sub

    <Fact>
    Public Sub NewFillsTheAsset()
        ' N fills the asset's name and purchase date from the register.
        Dim r = Run("evOprtnTag=N", Amc())
        Assert.Equal("-1", r(0))
        Assert.Equal("Generator", Field(r(1), "Assetname"))
        Assert.Equal("2024-03-01", Field(r(1), "Dateofpur"))
    End Sub

    <Fact>
    Public Sub NewForAssetNotInRegisterGivesV023()
        ' ZZ has no asset, so N answers status 1 with V023.
        Dim r = Run("evOprtnTag=N", Amc("ZZ"))
        Assert.Equal("1", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CreateIsQueuedApprovedAndViewed()
        ' After the base's Approve the contract is stored with U1, the default user, as maker, and
        ' View returns its amount.
        Approve(Amc())
        Assert.Equal("5000", Sql("SELECT Amcamount FROM LON_tFAMAMC"))
        Assert.Equal("U1", Sql("SELECT MkrID FROM LON_tFAMAMC"))
        Dim v = Run("evOprtnTag=V", Amc(amount:=""))
        Assert.Equal("-1", v(0))
        Assert.Equal("5000", Field(v(1), "Amcamount"))
    End Sub

    <Fact>
    Public Sub CreateWithoutAmountOrWithStartAfterEndIsRefused()
        ' A blank amount or a start after the end both answer V023 twice, and neither reaches the
        ' queue.
        Assert.Equal("V023,V023", Codes(Run("evOprtnTag=NC", Amc(amount:=""))(1)))
        Assert.Equal("V023,V023", Codes(Run("evOprtnTag=NC", Amc(start:="2027-06-01"))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub PercentAboveEightNeedsRemarks()
        ' 8.5 with blank remarks is refused with a message naming remarks, while 8 is queued, so
        ' the limit applies only strictly above 8.
        Dim r = Run("evOprtnTag=NC", Amc(percent:="8.5"))
        Assert.Equal("1", r(0))
        Assert.Contains("remarks", Field(r(1), "TEXT"))
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Amc(percent:="8"))(1)))
    End Sub

    <Fact>
    Public Sub ModifyLoadsContractOrPendingChange()
        ' M with a blank amount loads the stored 5000 and the asset name; after MC queues 6000, M
        ' shows the pending 6000 and approval writes it.
        Approve(Amc())
        Dim m = Run("evOprtnTag=M", Amc(amount:=""))
        Assert.Equal("5000", Field(m(1), "Amcamount"))
        Assert.Equal("Generator", Field(m(1), "Assetname"))
        Assert.Equal("P006", Codes(Run("evOprtnTag=MC", Amc(amount:="6000"))(1)))
        Assert.Equal("6000", Field(Run("evOprtnTag=M", Amc(amount:=""))(1), "Amcamount"))
        Run("evOprtnTag=A;evUsrId=U2", Amc())
        Assert.Equal("6000", Sql("SELECT Amcamount FROM LON_tFAMAMC"))
    End Sub

    <Fact>
    Public Sub ChangeWithoutAmountIsRefused()
        ' A change with a blank amount answers 1 with V023 and queues nothing.
        Approve(Amc())
        Dim r = Run("evOprtnTag=MC", Amc(amount:=""))
        Assert.Equal("1", r(0))
        Assert.Equal("V023", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ModifyWithoutContractGivesV017()
        ' With no contract stored M answers V017.
        Assert.Equal("V017", Codes(Run("evOprtnTag=M", Amc())(1)))
    End Sub

End Class
