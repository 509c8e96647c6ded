Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>
''' Tests of the loan-revision screen on the AcctEntryTest base. Entry, EntryTable and ValueField
''' point the base's shared tests at SAM_tERT and its EMI column.
''' </summary>
Public Class LON_ERTTests
    Inherits AcctEntryTest

    ''' <summary>
    ''' Each call builds a new screen bound to SAM_tERT's schema and caption files.
    ''' </summary>
    Protected Overrides Function Screen() As Object
        Return New OM_LON_ERT With {.ScrXmlSchema = "SAM_tERT.xml", .ScrXmlCaption = "SAM_tERT_Caption.xml"}
    End Function

    ''' <summary>
    ''' The present loan figures (SancAmt, LnAmt, ExEMI and the rest) are sent blank so that New can
    ''' fill them from the account. The requested revision is EMI 900, ROI 9 and tenure 60.
    ''' </summary>
    Private Shared Function Ert(Optional ByVal acct As String = "A1", Optional ByVal emi As String = "900", Optional ByVal chqDt As String = "", Optional ByVal pk As String = "") As String()()
        Return {New String() {"SAM_tERT", "BrID=001", "PrdID=P1", "AcctID=" & acct, "SancAmt=", "LnAmt=", "EMI=" & emi, "ROI=9", "Tenr=60", "ExEMI=", "ExROI=", "ExTenr=",
                    "RevLnAmt=", "ChequeDt=" & chqDt, "AssetCode=", "SecAmtChk=N", "SecPercentLBound=5", "SecPercentUBound=9"},
                New String() {"TBLCONTROL", "OprBrID=001"}, New String() {"TBLCONTROLDEF", "HDU_PK_ID=" & pk}, New String() {"TBLOMTASK", "TaskName="}}
    End Function

    ''' <summary>
    ''' The base's value goes into EMI and defaults to 900, so the base works on the same request
    ''' this class builds.
    ''' </summary>
    Protected Overrides Function Entry(ByVal acct As String, ByVal pk As String, Optional ByVal value As String = Nothing) As String()()
        Return Ert(acct, If(value, "900"), pk:=pk)
    End Function

    ''' <summary>
    ''' These two overrides name the table and the column that the base's shared tests read.
    ''' </summary>
    Protected Overrides ReadOnly Property EntryTable As String = "SAM_tERT"

    Protected Overrides ReadOnly Property ValueField As String = "EMI"

    ''' <summary>
    ''' Approve comes from the base; only the EMI varies here.
    ''' </summary>
    Private Sub Approved(Optional ByVal emi As String = "900")
        Approve(Ert(emi:=emi))
    End Sub

    <Fact>
    Public Sub NewFillsPresentFigures()
        ' New fills the account's present figures: ExEMI 1000 and RevLnAmt 80000. Tenr comes back
        ' as 72, replacing the 60 that was sent.
        Dim r = Run("evOprtnTag=N", Ert(emi:=""))
        Assert.Equal("-1", r(0))
        Assert.Equal("1000", Field(r(1), "ExEMI"))
        Assert.Equal("72", Field(r(1), "Tenr"))
        Assert.Equal("80000", Field(r(1), "RevLnAmt"))
    End Sub

    <Fact>
    Public Sub NewForUnknownAccountGivesV023()
        ' Account ZZ is unknown, so New answers status 0 with V023.
        Dim r = Run("evOprtnTag=N", Ert("ZZ"))
        Assert.Equal("0", r(0))
        Assert.Equal("V023", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub CreateIsQueuedApprovedAndViewed()
        ' After U2 approves, MkrID still holds U1, the maker, not the approver. View then returns
        ' EMI 900.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", Ert())(1)))
        Assert.Equal("900", Field(Run("evOprtnTag=U", Ert(emi:="", pk:="1"))(1), "EMI"))
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", Ert())(1)))
        Assert.Equal("U1", Sql("SELECT MkrID FROM SAM_tERT WHERE AcctID = 'A1'"))
        Dim v = Run("evOprtnTag=V", Ert(emi:=""))
        Assert.Equal("-1", v(0))
        Assert.Equal("900", Field(v(1), "EMI"))
    End Sub

    <Fact>
    Public Sub ApprovalRevisesTheLoanAccount()
        Approved()
        ' Approval copies the revised EMI, ROI and tenure onto the loan account, read back as one
        ' text joined with SQL's || operator.
        Assert.Equal("900|9|60", Sql("SELECT EMI || '|' || ROI || '|' || Tenure FROM LON_tInstEnt WHERE AcctID = 'A1'"))
    End Sub

    <Fact>
    Public Sub CreateOfExistingRevisionGivesV023()
        ' A second create for a revised account is refused with V023, the same code an unknown
        ' account gets.
        Approved()
        Assert.Equal("V023", Codes(Run("evOprtnTag=NC", Ert())(1)))
    End Sub

    <Fact>
    Public Sub ModifyLoadsRevisionOrPendingChange()
        ' Modify fetch returns the stored 900 at first; once a change waits, it returns the
        ' pending 850 instead.
        Approved()
        Assert.Equal("900", Field(Run("evOprtnTag=M", Ert(emi:=""))(1), "EMI"))
        Run("evOprtnTag=MC", Ert(emi:="850"))
        Assert.Equal("850", Field(Run("evOprtnTag=M", Ert(emi:=""))(1), "EMI"))
    End Sub

    <Fact>
    Public Sub ModifyWithoutRevisionGivesV017()
        ' Without an approved revision, the modify fetch answers V017.
        Assert.Equal("V017", Codes(Run("evOprtnTag=M", Ert())(1)))
    End Sub

    <Fact>
    Public Sub ChangeWithoutRevisionIsRefused()
        ' A change confirm with no revision on file answers status 1 with V002.
        Dim r = Run("evOprtnTag=MC", Ert(emi:="850"))
        Assert.Equal("1", r(0))
        Assert.Equal("V002", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ChangeOnApprovalMenuWaitsThenIsWritten()
        ' Without M02 the confirm answers P001 but only sets SendToEdit to Y, so EMI stays 900.
        ' Approval by U2 writes 850 and sets the flag back to N.
        Approved()
        Assert.Equal("P001", Codes(Run("evOprtnTag=MC", Ert(emi:="850"))(1)))
        Assert.Equal("Y", Sql("SELECT SendToEdit FROM SAM_tERT"))
        Assert.Equal("900", Sql("SELECT EMI FROM SAM_tERT"))
        Run("evOprtnTag=A;evUsrId=U2", Ert())
        Assert.Equal("850", Sql("SELECT EMI FROM SAM_tERT"))
        Assert.Equal("N", Sql("SELECT SendToEdit FROM SAM_tERT"))
    End Sub

    <Fact>
    Public Sub ChangeOnDirectMenuIsWrittenAtOnce()
        Approved()
        ' On M02 the change is written at once with LstModBy U1, and nothing is queued.
        Run("evOprtnTag=MC;evMnuId=M02", Ert(emi:="800"))
        Assert.Equal("800", Sql("SELECT EMI FROM SAM_tERT"))
        Assert.Equal("U1", Sql("SELECT LstModBy FROM SAM_tERT"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ChangeWithStaleChequeDateGivesV007()
        Approved()
        ' A cheque date of 01/01/2000 is refused with status 0 and V007, and nothing is queued.
        Dim r = Run("evOprtnTag=MC", Ert(emi:="850", chqDt:="01/01/2000"))
        Assert.Equal("0", r(0))
        Assert.Equal("V007", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

End Class
