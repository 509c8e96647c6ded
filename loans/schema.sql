-- The loans tables. A write to an approved row keeps a copy in the table's history (_H).
CREATE TABLE IF NOT EXISTS LON_tListQuery (Purpose TEXT PRIMARY KEY, SqlText TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS LON_tSectorType (SectorCode TEXT PRIMARY KEY, SectorName TEXT, HighLevel TEXT, LowLevel TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tSectorType_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, SectorCode TEXT, SectorName TEXT,
  HighLevel TEXT, LowLevel TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
-- List items: the query of each purpose.
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('SectorType', 'SELECT SectorCode AS ItemCode, SectorName AS ItemDesc FROM LON_tSectorType WHERE Approved = ''Y'' ORDER BY SectorCode');
-- Business rules (BRValidation.ClsBRValidation): a query per table and operation that holds when it gives a true value.
CREATE TABLE IF NOT EXISTS LON_tBRRule (TblName TEXT NOT NULL, OprTag TEXT NOT NULL, RuleSql TEXT NOT NULL, MsgCode TEXT NOT NULL, MsgParam TEXT);
-- Issue 6: suit, SARFAESI, provision, ERT, AMC, documents, special settlement and payout screens.
-- The suit and SARFAESI entry of a loan account, written on approval.
CREATE TABLE IF NOT EXISTS LON_tSuitDetl (BrID TEXT, PrdID TEXT, AcctID TEXT,
  PreliminDt TEXT, Decreeamt TEXT, FinalDecDt TEXT, FDPAmt TEXT, ExecutionDt TEXT, SuitRemarks TEXT, PropAddr TEXT, 
  Measurements TEXT, Border TEXT, Eastby TEXT, westby TEXT, Southby TEXT, Northby TEXT, DemandNoticedt TEXT, DNdt1 TEXT, 
  DNdt2 TEXT, DNdt3 TEXT, DNdt4 TEXT, DMDAMT1 TEXT, DMDAMT2 TEXT, DMDAMT3 TEXT, DMDAMT4 TEXT, PublicationDt TEXT, 
  PossesionDt TEXT, Possesion TEXT, SymPublicationDt TEXT, Fillingdt TEXT, PhyPossesionDT TEXT, Valuationdt TEXT, 
  NatureofProp TEXT, Marketval TEXT, DistressOrForced TEXT, ReserveDt1 TEXT, SaleDt1 TEXT, PublicationsaleDT1 TEXT, 
  AuctionDt1 TEXT, NOofBidders1 TEXT, BidderName1 TEXT, BidAmt1 TEXT, CertsaleDt1 TEXT, SarfesiRemarks1 TEXT, ReserveDt2 
  TEXT, SaleDt2 TEXT, PublicationsaleDT2 TEXT, AuctionDt2 TEXT, NOofBidders2 TEXT, BidderName2 TEXT, BidAmt2 TEXT, 
  CertsaleDt2 TEXT, SarfesiRemarks2 TEXT, ReserveDt3 TEXT, SaleDt3 TEXT, PublicationsaleDT3 TEXT, AuctionDt3 TEXT, 
  NOofBidders3 TEXT, BidderName3 TEXT, BidAmt3 TEXT, CertsaleDt3 TEXT, SarfesiRemarks3 TEXT, RerservePrice1 TEXT, 
  RerservePrice2 TEXT, RerservePrice3 TEXT, Dateofsiuit TEXT, Plaintamt TEXT, Appeal TEXT, FDPNO TEXT, EPFailed TEXT, 
  Ntrofsuit TEXT, SuitNo TEXT, NamePanlAdvct TEXT, AppealNo TEXT, DtOfJudgment TEXT, DtOfJudgmentEp TEXT, SymDtPosTkn 
  TEXT, PhyDtPosTkn TEXT, NmeEnforagncy TEXT, Litigation TEXT, NameofCourt TEXT, CaseNO TEXT, Outcomeofcase TEXT, 
  NmeofpnlVlr TEXT,
  MkrID TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
-- Its history: a copy of the row at each write, keyed by rowid.
CREATE TABLE IF NOT EXISTS LON_tSuitDetl_H AS SELECT * FROM LON_tSuitDetl WHERE 0;
-- The revision of a loan account's EMI, rate and tenure (OM_LON_ERT).
CREATE TABLE IF NOT EXISTS SAM_tERT (BrID TEXT, PrdID TEXT, AcctID TEXT, SancAmt TEXT, LnAmt TEXT, EMI TEXT, ROI TEXT, Tenr TEXT, ExEMI TEXT, ExROI TEXT,
  ExTenr TEXT, RevLnAmt TEXT, ChequeDt TEXT, MkrID TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS SAM_tERT_H AS SELECT * FROM SAM_tERT WHERE 0;
-- A revision's cheque date (dd/mm/yyyy) lies within six months of today.
INSERT INTO LON_tBRRule (TblName, OprTag, RuleSql, MsgCode, MsgParam) SELECT 'SAM_tERT', 'MC',
  'SELECT COALESCE(@ChequeDt, '''') = '''' OR substr(@ChequeDt, 7, 4) || ''-'' || substr(@ChequeDt, 4, 2) || ''-'' || substr(@ChequeDt, 1, 2) BETWEEN date(''now'', ''-6 months'') AND date(''now'', ''+6 months'')',
  'V007', 'Cheque date|six months from current date.'
  WHERE NOT EXISTS (SELECT 1 FROM LON_tBRRule WHERE TblName = 'SAM_tERT' AND MsgCode = 'V007');
-- The fixed asset register (made by the fixed asset module; the tests and example/seed.sql add rows) and the assets' maintenance contracts (OM_FAM_AMC),
-- both keyed by branch and account.
CREATE TABLE IF NOT EXISTS LON_tFAMAsset (BrID TEXT, AcctID TEXT, Assetname TEXT, Dateofpurchase TEXT, OCP TEXT, PRIMARY KEY (BrID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tFAMAMC (BrID TEXT, AcctID TEXT, warranenddate TEXT, Amcstdate TEXT, Amcendate TEXT, Amcamount TEXT, Roapproval TEXT,
  Percent TEXT, Remarks TEXT, MkrID TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tFAMAMC_H AS SELECT * FROM LON_tFAMAMC WHERE 0;
-- The post-sanction inspection of a loan account's property (OM_LON_Provision).
CREATE TABLE IF NOT EXISTS LON_tProvision (BrID TEXT, PrdID TEXT, AcctID TEXT, Asondate TEXT, MarBui TEXT, Property TEXT, TXTNameProp TEXT, TXTNameLegal TEXT,
  Attach TEXT, Attachnew TEXT, SecId TEXT, PropId TEXT, RezVal TEXT, MkrID TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tProvision_H AS SELECT * FROM LON_tProvision WHERE 0;
