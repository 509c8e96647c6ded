Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL_Loans
    ''' <summary>
    ''' The suit and SARFAESI entry of a loan account (LON_tSuitDetl, one row per branch, product and
    ''' account), written when a checker approves it, with a copy in LON_tSuitDetl_H at each write.
    ''' </summary>
    Public Class DAL_LoanSuit
        Public Property ScrXmlSchema As String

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

        Private Shared Function FnCols(ByVal strFmt As String) As String
            Return String.Join(", ", Enumerable.Range(0, SuitCols.GetLength(0)).Select(Function(i) String.Format(strFmt, SuitCols(i, 0), SuitCols(i, 1))))
        End Function

        ''' <summary>The account's entry by its table columns; "1" when it has none.</summary>
        Public Function FnLngetsuitdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "LON_tSuitDetl", "SELECT * FROM LON_tSuitDetl WHERE BrID = @b AND PrdID = @p AND AcctID = @a",
                "@b", strBrID, "@p", strPrdID, "@a", strAcctID))
        End Function

        ''' <summary>The account's entry to view: its key (LON_tInstEnt) and its fields under the screen's names (TBLCONTROL); "1" when it has none.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Const Whr As String = " FROM LON_tSuitDetl WHERE BrID = @b AND PrdID = @p AND AcctID = @a"
            Dim ds As DataSet = DataAccess.FnGetDataSet(strUnqID, "LON_tInstEnt", "SELECT BrID, PrdID, AcctID, LstModBy, LstModDt" & Whr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID)
            ds.Tables.Add(DataAccess.FnGetDataSet(strUnqID, "TBLCONTROL", "SELECT " & FnCols("{1} AS {0}") & Whr, "@b", strBrID, "@p", strPrdID, "@a", strAcctID).Tables(0).Copy())
            Return FnFound(ds)
        End Function

        ''' <summary>A copy from the history by its key; "1" when there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Return FnFound(DataAccess.FnGetDataSet(strUnqID, "LON_tSuitDetl_H", "SELECT rowid AS HistID, * FROM LON_tSuitDetl_H WHERE rowid = @h", "@h", strHistID))
        End Function

        ''' <summary>
        ''' Writes the approved entry: the account of the screen's first table, the fields of its
        ''' TBLCONTROL, the maker (MkrID) and the checker; then keeps a copy in the history.
        ''' </summary>
        Public Function FnUpdLONAct(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Object,
                                    ByVal strArrID As String, ByVal intRows As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Dim ds As DataSet = New StrManip().FnXMLToDS(strXML)
            Dim acct As DataRow = ds.Tables(0).Rows(0), ctl As DataRow = ds.Tables("TBLCONTROL").Rows(0)
            Dim prms As New List(Of Object) From {"@BrID", FnVal(acct, "BrID"), "@PrdID", FnVal(acct, "PrdID"), "@AcctID", FnVal(acct, "AcctID"), "@MkrID", FnVal(acct, "MkrID"), "@u", strUsrID, "@t", strDtTime}
            For i As Integer = 0 To SuitCols.GetLength(0) - 1
                prms.Add("@" & SuitCols(i, 1))
                prms.Add(FnVal(ctl, SuitCols(i, 0)))
            Next
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tSuitDetl (BrID, PrdID, AcctID, " & FnCols("{1}") & ", MkrID, LstModBy, LstModDt) VALUES (@BrID, @PrdID, @AcctID, " &
                FnCols("@{1}") & ", @MkrID, @u, @t) ON CONFLICT (BrID, PrdID, AcctID) DO UPDATE SET " & FnCols("{1} = excluded.{1}") &
                ", MkrID = excluded.MkrID, LstModBy = excluded.LstModBy, LstModDt = excluded.LstModDt", prms.ToArray())
            DataAccess.FnExecute(strUnqID, "INSERT INTO LON_tSuitDetl_H (BrID, PrdID, AcctID, " & FnCols("{1}") & ", MkrID, LstModBy, LstModDt) SELECT BrID, PrdID, AcctID, " & FnCols("{1}") &
                ", MkrID, LstModBy, LstModDt FROM LON_tSuitDetl WHERE BrID = @BrID AND PrdID = @PrdID AND AcctID = @AcctID", prms.ToArray())
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Deletes the entry of the account strScrMVal ("branch|product|account"); "0" with message V023 when it has none.</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strCurStat As String, ByVal blnAllowAdd As Boolean) As String()
            Dim k() As String = (strScrMVal & "||").Split("|"c)
            Dim n As Integer = DataAccess.FnExecute(strUnqID, "DELETE FROM LON_tSuitDetl WHERE BrID = @b AND PrdID = @p AND AcctID = @a", "@b", k(0), "@p", k(1), "@a", k(2))
            Return If(n = 0, FnMsgReply("0", "V023", "", "Record"), New String() {"-1", ""})
        End Function

        ''' <summary>"-1" and the DataSet's XML when its first table has rows, else "1".</summary>
        Friend Shared Function FnFound(ByVal ds As DataSet) As String()
            Return New String() {If(ds.Tables(0).Rows.Count = 0, "1", "-1"), New StrManip().FnDSToXML(ds)}
        End Function
    End Class
End Namespace
