Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>
    ''' The suit and SARFAESI entry of a loan account (LON_tSuitDetl, one row per branch, product and
    ''' account), written when a checker approves it, with a copy in LON_tSuitDetl_H at each write.
    ''' </summary>
    Public Class DAL_LoanSuit
        Inherits DAL_AcctEntry

        ''' <summary>
        ''' The table name goes to the DAL_AcctEntry base, and FnUpdLONAct's FnWrite call below runs
        ''' on that base.
        ''' </summary>
        Public Sub New()
            MyBase.New("LON_tSuitDetl")
        End Sub

        ''' <summary>The screen's TBLCONTROL fields and the LON_tSuitDetl columns they hold.</summary>
        Friend Shared ReadOnly SuitCols(,) As String = {
            {"PRELIMIN", "PreliminDt"}, {"ttsfplintamt", "Decreeamt"}, {"Final", "FinalDecDt"}, {"FDP", "FDPAmt"}, {"EXEC", "ExecutionDt"}, {"Mulremark", 
            "SuitRemarks"}, {"TXTADD", "PropAddr"}, {"TTMeasure", "Measurements"}, {"TTBorder", "Border"}, {"TTEAST", "Eastby"}, {"TTWEST", "westby"}, 
            {"TTSouth", "Southby"}, {"TTNORTH", "Northby"}, {"TTDAOFNOTICEISSEDT", "DemandNoticedt"}, {"DN1", "DNdt1"}, {"DN2", "DNdt2"}, {"DN3", "DNdt3"}, 
            {"DN4", "DNdt4"}, {"TTDEM1", "DMDAMT1"}, {"TTDEM2", "DMDAMT2"}, {"TTDEM3", "DMDAMT3"}, {"TTDEM4", "DMDAMT4"}, {"TTpublicationdt", "PublicationDt"}, 
            {"TTDAOFPOSSIONDT", "PossesionDt"}, {"CBOFSARFAESIINITD", "Possesion"}, {"TTDSYM", "SymPublicationDt"}, {"TTDCJM", "Fillingdt"}, {"TTDPublic", 
            "PhyPossesionDT"}, {"TTVAL", "Valuationdt"}, {"Nature", "NatureofProp"}, {"ttsfVALOFPROPERTY", "Marketval"}, {"Forced", "DistressOrForced"}, 
            {"TTDRP1", "ReserveDt1"}, {"TTDAOFSALEDT", "SaleDt1"}, {"TTDSN1", "PublicationsaleDT1"}, {"TTDDA1", "AuctionDt1"}, {"TTNO1", "NOofBidders1"}, 
            {"TTName1", "BidderName1"}, {"TTBID1", "BidAmt1"}, {"TTDCERT1", "CertsaleDt1"}, {"Mulremark1", "SarfesiRemarks1"}, {"TTDRP2", "ReserveDt2"}, 
            {"TTDSN2", "SaleDt2"}, {"TTDPublic2", "PublicationsaleDT2"}, {"TTDDA2", "AuctionDt2"}, {"TTNO2", "NOofBidders2"}, {"TTName2", "BidderName2"}, 
            {"TTBID2", "BidAmt2"}, {"TTDCERT2", "CertsaleDt2"}, {"Mulremark2", "SarfesiRemarks2"}, {"TTDRP3", "ReserveDt3"}, {"TTDSN3", "SaleDt3"}, 
            {"TTDPublic3", "PublicationsaleDT3"}, {"TTDDA3", "AuctionDt3"}, {"TTNO3", "NOofBidders3"}, {"TTName3", "BidderName3"}, {"TTBID3", "BidAmt3"}, 
            {"TTDCERT3", "CertsaleDt3"}, {"Mulremark3", "SarfesiRemarks3"}, {"TTRES1", "RerservePrice1"}, {"TTRES2", "RerservePrice2"}, {"TTRES3", 
            "RerservePrice3"}, {"TTDdateofsuit", "Dateofsiuit"}, {"TXTPlaintAmt", "Plaintamt"}, {"TXTappeal", "Appeal"}, {"TXTfdpCaseno", "FDPNO"}, {"TXTepfail", 
            "EPFailed"}, {"TXTNtrSuit", "Ntrofsuit"}, {"TXTSuitno", "SuitNo"}, {"TXTpnladvcate", "NamePanlAdvct"}, {"TXTApealno", "AppealNo"}, {"TTDjdgmntord", 
            "DtOfJudgment"}, {"TTDjdgmntep", "DtOfJudgmentEp"}, {"TTDDtpostkn", "SymDtPosTkn"}, {"TTDDtPhyDtpostkn", "PhyDtPosTkn"}, {"TXTNmEnfragncy", 
            "NmeEnforagncy"}, {"TXTLitigtion", "Litigation"}, {"TXTNamecourt", "NameofCourt"}, {"TXTcaseno", "CaseNO"}, {"TXTOutcmcase", "Outcomeofcase"}, 
            {"TXTvalrname", "NmeofpnlVlr"}}

        ''' <summary>
        ''' Joins the SuitCols pairs with ", ", formatting each pair through strFmt, where {0} is
        ''' the screen field and {1} the column; with "{1} AS {0}" the list starts "PreliminDt AS
        ''' PRELIMIN, Decreeamt AS ttsfplintamt", so every column comes back under its screen name.
        ''' </summary>
        Private Shared Function FnCols(ByVal strFmt As String) As String
            Return String.Join(", ", Enumerable.Range(0, SuitCols.GetLength(0)).Select(Function(i) String.Format(strFmt, SuitCols(i, 0), SuitCols(i, 1))))
        End Function

        ''' <summary>The account's entry by its table columns; "1" when it has none.</summary>
        Public Function FnLngetsuitdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            ' SELECT * returns the table's own column names, not the screen names that Fngetdata
            ' gives through FnCols.
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "LON_tSuitDetl", "SELECT * FROM LON_tSuitDetl WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
        End Function

        ''' <summary>The account's entry to view: its key (LON_tInstEnt) and its fields under the screen's names (TBLCONTROL); "1" when it has none.</summary>
        Public Overrides Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            ' Both queries share this filter and take the same three parameters, so the key table
            ' and TBLCONTROL come from the same row, or are both empty.
            Const Whr As String = " FROM LON_tSuitDetl WHERE BrID = @b AND PrdID = @p AND AcctID = @a"
            ' The first table is named LON_tInstEnt even though it reads LON_tSuitDetl; it carries
            ' only the key and the last-change stamps.
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT BrID, PrdID, AcctID, LstModBy, LstModDt" & Whr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            ' Copy() is needed because a DataTable can belong to only one DataSet, and adding the
            ' other query's table directly would throw.
            ds.Tables.Add(DataAccess.FnGetDataSet(strUnqID, "TBLCONTROL", "SELECT " & FnCols("{1} AS {0}") & Whr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID).Tables(0).Copy())
            Return FnFound(ds)
        End Function

        ''' <summary>Writes the approved entry: the account of the screen's first table with its maker (MkrID), and the fields of its TBLCONTROL.</summary>
        Public Overrides Function FnUpdLONAct(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Object,
                                              ByVal strNxtStg As String, ByVal intLevel As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            ' The XML must hold a first table and a TBLCONTROL table, each with at least one row;
            ' only row 0 of each is read.
            Dim ds As DataSet = New StrManip().FnXMLToDS(strXML)
            Dim acct As DataRow = ds.Tables(0).Rows(0), ctl As DataRow = ds.Tables("TBLCONTROL").Rows(0)
            ' The columns are the key, MkrID, then every SuitCols column in array order;
            ' DataColumn defaults to String, so each value stays text.
            Dim dt As New DataTable
            For Each c As String In {"BrID", "PrdID", "AcctID", "MkrID"}
                dt.Columns.Add(c)
            Next
            For i As Integer = 0 To SuitCols.GetLength(0) - 1
                dt.Columns.Add(SuitCols(i, 1))
            Next
            ' Rows.Add with no values appends one row whose cells start as DBNull until the loops
            ' below fill them.
            Dim row As DataRow = dt.Rows.Add()
            For Each c As String In {"BrID", "PrdID", "AcctID", "MkrID"}
                ' The key and maker come from the first table, not from TBLCONTROL.
                row(c) = FnVal(acct, c)
            Next
            For i As Integer = 0 To SuitCols.GetLength(0) - 1
                ' Each pair copies a screen field into its column; for i = 0, ctl("PRELIMIN") goes
                ' to row("PreliminDt").
                row(SuitCols(i, 1)) = FnVal(ctl, SuitCols(i, 0))
            Next
            ' FnWrite gets the single built row with the user and time stamps; its result is not
            ' checked, so the reply below does not depend on it.
            FnWrite(strUnqID, row, strUsrID, strDtTime)
            Return New String() {"-1", ""}
        End Function
    End Class
End Namespace
