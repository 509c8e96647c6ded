Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.OM_LOANS
Imports Xunit

''' <summary>The jobs of OM_LoanChqH2H: those of ClaimScreenTest and ClaimExportTest, and its own.</summary>
Public Class LoanChqH2HTests
    Inherits ClaimExportTest

    ''' <summary>
    ''' Returned as Object, so the calls made on it here are late-bound.
    ''' </summary>
    Protected Overrides Function Screen() As Object
        Return New OM_LoanChqH2H With {.ScrXmlSchema = "SAM_tClaim.xml", .ScrXmlCaption = "SAM_tClaim_Caption.xml"}
    End Function

    ''' <summary>
    ''' The export passes "H2H" as FnExport's second argument.
    ''' </summary>
    Protected Overrides Function Export() As String()
        Return Screen().FnExport(Filter(), "H2H")
    End Function

    <Fact>
    Public Sub ErrorExportWritesClaimsExportedAlreadyCalcExportTheTotalAndNeitherRecordsAnExport()
        SeedClaims()
        SeedExported()
        Dim e As String() = Screen().FnErrorExport(Filter())
        ' Each export must close its connection before the next call.
        NoConnectionLeft()
        Dim c As String() = Screen().FnCalcExport(Filter())
        NoConnectionLeft()
        Assert.Equal({"ClaimID,BrID,PrdID,AcctID,TxnType,TxnDt,Payee,Amount", "C1,001,P1,A1,CLM,2026-12-01,Asha,1500"}, File.ReadAllLines(e(1)))
        Assert.Equal({"Claims,Amount", "1,700"}, File.ReadAllLines(c(1)))
        ' The count is the same after both exports, so neither recorded one.
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM LON_tClaimExport"))
        File.Delete(e(1))
        File.Delete(c(1))
    End Sub

    <Fact>
    Public Sub ReprintFetchListsTheClaimsExportedAlready()
        SeedClaims()
        SeedExported()
        ' The regex count proves that only the claim exported already is listed.
        Dim r As String() = Screen().FnFetchFrmDB(Filter(payFileType:="Reprint"))
        Assert.Equal("-1", r(0))
        Assert.Equal("C1", Field(r(2), "ClaimID"))
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(r(2), "<ClaimID>").Count)
    End Sub

    <Fact>
    Public Sub SavingAPrintBatchRecordsTheClaimsPrinted()
        SeedClaims()
        ' Tag E records each printed claim with an empty FileName.
        Dim r As String() = Screen().FnSetToDB(Filter("evOprtnTag=E"))
        Assert.Equal("P003", Codes(r(1)))
        Assert.Equal("2", Sql("SELECT COUNT(*) FROM LON_tClaimExport WHERE FileName = ''"))
    End Sub

    <Fact>
    Public Sub SequenceIsReadThenIssued()
        Dim om As OM_LoanChqH2H = Screen()
        ' The fetch opens a connection that FnSequence then uses; finally closes it by the key it
        ' was opened under even if an assert fails.
        om.FnFetchFrmDB(Filter())
        Try
            Assert.Equal("1", om.FnSequence("CHQ", "001", "G"))
            Assert.Equal("1", om.FnSequence("CHQ", "001", "I"))
            Assert.Equal("2", om.FnSequence("CHQ", "001", "G"))
        Finally
            Call New DAComCon().FuncCloseConnection("U1LS012026-12-15 10:00:00")
        End Try
    End Sub

    <Fact>
    Public Sub SequenceCalledOnItsOwnIssuesFromTheDatabase()
        For Each expected As String In {"1", "2"}
            ' S on its own issues from the database at each call, so the stored LastValue ends at
            ' 2 after two calls; the connection is closed after each one.
            Assert.Equal(expected, CStr(Screen().FnSequence("CHQ", "205", "S")))
            Call New DAComCon().FuncCloseConnection(Nothing)
        Next
        Assert.Equal("2", Sql("SELECT LastValue FROM FRW_tSequence WHERE Purpose = 'CHQ' AND BrID = '205'"))
    End Sub
End Class
