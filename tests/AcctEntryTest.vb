Imports Xunit

''' <summary>
''' The screens that keep an entry per loan account (suit, SARFAESI, revision, AMC, provision): a
''' sample account, a request run by its operation tag, and the jobs they handle alike.
''' </summary>
Public MustInherit Class AcctEntryTest
    Inherits LoanScreenTest

    ''' <summary>The screen's tables for an account and a queue, draft or history key; value (when given) goes into ValueField.</summary>
    Protected MustOverride Function Entry(ByVal acct As String, ByVal pk As String, Optional ByVal value As String = Nothing) As String()()

    ''' <summary>A field of the screen that a change may set to any number.</summary>
    Protected MustOverride ReadOnly Property ValueField As String

    ''' <summary>The name of ValueField in the history.</summary>
    Protected Overridable ReadOnly Property HistField As String
        Get
            ' Because this defaults to ValueField, HistoryShowsEarlierVersion reads the same field
            ' name from the history response unless a subclass overrides it.
            Return ValueField
        End Get
    End Property

    ''' <summary>The table that holds the screen's entries.</summary>
    Protected MustOverride ReadOnly Property EntryTable As String

    Public Sub New()
        ' Seeds loan account A1, which Sample and every test's Entry("A1", ...) use; xUnit builds
        ' a new instance for each Fact, so each test starts with this row.
        Sql("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, SanctionAmt, LnAmt, EMI, ROI, Tenure) VALUES ('001', 'P1', 'A1', '100000', '80000', '1000', '10', '72')")
    End Sub

    Protected Overrides ReadOnly Property EnvPrefix As String = "evLogTime=10:00;"

    Protected Overrides Function Sample() As String()()
        ' An empty key and no value give a fresh entry for A1 with nothing queued, drafted or
        ' historic to look up.
        Return Entry("A1", "")
    End Function

    ''' <summary>Enters the tables and has another user approve them.</summary>
    Protected Sub Approve(ByVal tables()() As String)
        ' Order matters: the entry must first be submitted (NC) by the default user so there is
        ' something waiting for approval.
        Assert.Equal("P006", Codes(Run("evOprtnTag=NC", tables)(1)))
        ' The approval runs as U2, a different user, because an approval by the submitter answers
        ' P010 and leaves EntryTable empty.
        Assert.Equal("P003", Codes(Run("evOprtnTag=A;evUsrId=U2", tables)(1)))
    End Sub

    <Fact>
    Public Sub MakerCannotApproveOwnEntry()
        Run("evOprtnTag=NC", Entry("A1", ""))
        ' The same user who submitted tries to approve, so the entry stays out of EntryTable, as
        ' the count of 0 confirms.
        Assert.Equal("P010", Codes(Run("evOprtnTag=A", Entry("A1", ""))(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM " & EntryTable))
    End Sub

    <Fact>
    Public Sub MakerApprovalAnswersFailure()
        Run("evOprtnTag=NC", Entry("A1", ""))
        Dim r = Run("evOprtnTag=A", Entry("A1", ""))
        ' r(0) is "0" on this failure, against "-1" on the successful delete below.
        Assert.Equal("0", r(0))
        Assert.Equal("P010", Codes(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM " & EntryTable))
    End Sub

    <Fact>
    Public Sub ApprovalWhoseDataLayerFailsIsNotSwallowed()
        Run("evOprtnTag=NC", Entry("A1", ""))
        ' Dropping EntryTable after submission makes the approval's write fail; the test expects
        ' the exception to reach the caller and the queued row to keep status P.
        Sql("DROP TABLE " & EntryTable)
        Assert.ThrowsAny(Of Exception)(Function() Run("evOprtnTag=A;evUsrId=U2", Entry("A1", "")))
        Assert.Equal("P", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectMarksEntryRejected()
        Run("evOprtnTag=NC", Entry("A1", ""))
        ' The reject is done by U2; after it the queued row's status is R.
        Assert.Equal("P004", Codes(Run("evOprtnTag=R;evUsrId=U2", Entry("A1", ""))(1)))
        Assert.Equal("R", Sql("SELECT Status FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RejectWithNothingWaitingAnswersFailure()
        ' Nothing was submitted beforehand, so the reject finds no waiting entry and answers E001.
        Dim r = Run("evOprtnTag=R;evUsrId=U2", Entry("A1", ""))
        Assert.Equal("0", r(0))
        Assert.Equal("E001", Codes(r(1)))
    End Sub

    <Fact>
    Public Sub ViewWithoutEntryGivesV002()
        Assert.Equal("V002", Codes(Run("evOprtnTag=V", Entry("A1", ""))(1)))
    End Sub

    <Fact>
    Public Sub DeleteRemovesEntry()
        ' Delete needs an approved entry on file; without one it answers V023, as the next test
        ' shows.
        Approve(Entry("A1", ""))
        Dim d = Run("evOprtnTag=D", Entry("A1", ""))
        Assert.Equal("-1", d(0))
        Assert.Equal("P004", Codes(d(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM " & EntryTable))
    End Sub

    <Fact>
    Public Sub DeleteOfEntryNotOnFileTellsV023()
        Assert.Equal("V023", Codes(Run("evOprtnTag=D", Entry("A1", ""))(1)))
    End Sub

    <Fact>
    Public Sub SecurityCheckEventTogglesTask()
        ' Calls the screen's UI event handler directly for the SecAmtChk onchange event instead of
        ' going through Run.
        Dim r = Screen().FnCallFrmUIEvent(Req("", Entry("A1", "")), "SecAmtChk", "onchange")
        Assert.Equal("TSK_DSB", Field(r(1), "evTASKNAME"))
        Assert.Equal("0", Field(r(1), "SecPercentUBound"))
    End Sub

    <Fact>
    Public Sub HistoryShowsEarlierVersion()
        ' Version 71 is approved first, then changed to 72 and approved, so history key 1 should
        ' still return 71.
        Approve(Entry("A1", "", "71"))
        Run("evOprtnTag=MC", Entry("A1", "", "72"))
        Run("evOprtnTag=A;evUsrId=U2", Entry("A1", ""))
        Assert.Equal("71", Field(Run("evOprtnTag=H", Entry("A1", "1"))(1), HistField))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndSubmitted()
        ' Saves a draft holding 71 (NF), fetches it by draft key 1 (G), updates it to 72 (GF) and
        ' submits it (GC), after which FRW_tDraft is empty and the queued screen XML carries 72.
        Assert.Equal("P005", Codes(Run("evOprtnTag=NF", Entry("A1", "", "71"))(1)))
        Assert.Equal("71", Field(Run("evOprtnTag=G", Entry("A1", "1"))(1), ValueField))
        Assert.Equal("P005", Codes(Run("evOprtnTag=GF", Entry("A1", "1", "72"))(1)))
        Assert.Equal("-1", Run("evOprtnTag=GC", Entry("A1", "1", "72"))(0))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
        Assert.Contains(">72<", Sql("SELECT ScrXml FROM FRW_tUnAuth"))
    End Sub
End Class
