Imports WELNONO.OM_LOANS
Imports Xunit

Public Class LON_ProvisionTests
    Inherits AcctEntryTest

    Protected Overrides Function Screen() As Object
        Return New OM_LON_Provision With {.ScrXmlSchema = "SAM_tProvision.xml", .ScrXmlCaption = "SAM_tERT_Caption.xml"}
    End Function

    ''' <summary>
    ''' acct, rezVal, asOn and valuer each override one field of the first table, and pk becomes
    ''' HDU_PK_ID. The default inspection date is 2026-11-30.
    ''' </summary>
    Private Shared Function Psir(Optional ByVal acct As String = "A1", Optional ByVal rezVal As String = "400000", Optional ByVal asOn As String = "2026-11-30",
                                 Optional ByVal valuer As String = "R. Iyer", Optional ByVal pk As String = "") As String()()
        Return {New String() {"SAM_tERT", "BrID=001", "PrdID=P1", "AcctID=" & acct, "Asondate=" & asOn, "MarBui=Roof laid", "Property=Residential", "TXTNameProp=" & valuer,
                    "TXTNameLegal=S. Rao", "Attach=photo.jpg", "Attachnew=psir.pdf", "SecId=S1", "PropId=PR1", "RezVal=" & rezVal, "AssetCode=", "SecAmtChk=N",
                    "SecPercentLBound=", "SecPercentUBound="},
                New String() {"TBLCONTROL", "OprBrID=001"}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk, "HDU_OPERATED_BY_BRID=001"}, New String() {"TBLOMTASK", "TaskName="}}
    End Function

    Protected Overrides Function Entry(ByVal acct As String, ByVal pk As String, Optional ByVal value As String = Nothing) As String()()
        ' Maps the account, key and optional value onto Psir, with the value defaulting to 400000
        ' when Nothing is passed.
        Return Psir(acct, If(value, "400000"), pk:=pk)
    End Function

    ''' <summary>
    ''' Overrides the base class's table name and value column with LON_tProvision and RezVal.
    ''' </summary>
    Protected Overrides ReadOnly Property EntryTable As String = "LON_tProvision"

    Protected Overrides ReadOnly Property ValueField As String = "RezVal"

    <Fact>
    Public Sub NewOffersValuerOfLatestInspection()
        ' With no inspection on file, N gives an empty valuer.
        Assert.Equal("", Field(Run("evOprtnTag=N", Psir(valuer:=""))(1), "TXTNameProp"))
        Approve(Psir(valuer:="R. Iyer"))
        ' After one inspection is approved, N offers its valuer and legal name even though the
        ' request sends the valuer blank.
        Dim r = Run("evOprtnTag=N", Psir(valuer:=""))
        Assert.Equal("-1", r(0))
        Assert.Equal("R. Iyer", Field(r(1), "TXTNameProp"))
        Assert.Equal("S. Rao", Field(r(1), "TXTNameLegal"))
    End Sub

    <Fact>
    Public Sub NewForUnknownAccountGivesV023()
        ' ZZ is not an account, so N answers 1 with V023.
        Dim r = Run("evOprtnTag=N", Psir("ZZ"))
        Assert.Equal("1", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CreateIsQueuedApprovedAndViewed()
        Approve(Psir())
        Assert.Equal("400000", Sql("SELECT RezVal FROM LON_tProvision"))
        ' The stored row records U1 as maker, and V with a blank valuer shows the approved R.
        ' Iyer.
        Assert.Equal("U1", Sql("SELECT MkrID FROM LON_tProvision"))
        Assert.Equal("R. Iyer", Field(Run("evOprtnTag=V", Psir(valuer:=""))(1), "TXTNameProp"))
    End Sub

    <Fact>
    Public Sub CreateWithInspectionDateAfterTodayIsRefused()
        ' An inspection date of 2999-01-01 is refused with a message naming Date of Inspection,
        ' and nothing is queued.
        Dim r = Run("evOprtnTag=NC", Psir(asOn:="2999-01-01"))
        Assert.Equal("1", r(0))
        Assert.Contains("Date of Inspection", Field(r(1), "TEXT"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub CreateAgainOnSameDateIsRefused()
        Approve(Psir())
        ' A second entry on the same inspection date is refused. The check reads the raw answer
        ' text for PSIR ENTRY AVAILABLE.
        Dim r = Run("evOprtnTag=NC", Psir())
        Assert.Contains("PSIR ENTRY AVAILABLE", r(1))
    End Sub

    <Fact>
    Public Sub ModifyLoadsInspectionOrPendingChange()
        Approve(Psir())
        ' M shows the stored 400000 until a change is queued, then shows the pending 450000.
        Assert.Equal("400000", Field(Run("evOprtnTag=M", Psir(rezVal:=""))(1), "RezVal"))
        Assert.Equal("P006", Codes(Run("evOprtnTag=MC", Psir(rezVal:="450000"))(1)))
        Assert.Equal("450000", Field(Run("evOprtnTag=M", Psir(rezVal:=""))(1), "RezVal"))
    End Sub

    <Fact>
    Public Sub ModifyWhileChangeWaitsAnswersSuccess()
        Approve(Psir())
        Run("evOprtnTag=MC", Psir(rezVal:="450000"))
        ' While a change waits for approval, M still answers -1 and returns the pending value.
        Dim r = Run("evOprtnTag=M", Psir(rezVal:=""))
        Assert.Equal("-1", r(0))
        Assert.Equal("450000", Field(r(1), "RezVal"))
    End Sub

    <Fact>
    Public Sub ModifyWithoutInspectionGivesV017()
        ' With no inspection stored, M answers V017.
        Assert.Equal("V017", Codes(Run("evOprtnTag=M", Psir())(1)))
    End Sub
End Class
