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
-- The special settlement of a loan account and the amounts it waives per balance type (OM_AcctSplSett), with the history of the approved ones.
CREATE TABLE IF NOT EXISTS LON_tAcctSplSett (BrID TEXT, PrdID TEXT, AcctID TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT,
  PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tAcctSplDetl (BrID TEXT, PrdID TEXT, AcctID TEXT, BalnType TEXT, WaiverAmt TEXT, BusnDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tAcctSplSett_H (BrID TEXT, PrdID TEXT, AcctID TEXT, GrdXml TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT,
  LstApprvdDt TEXT);
-- The documents held for a loan account, a row per document type (OM_LonDocDetl), with a copy at each approval.
CREATE TABLE IF NOT EXISTS LON_tDocDetails (BrID TEXT, PrdID TEXT, AcctID TEXT, DocTypeID TEXT, DocRecDt TEXT, ExpDate TEXT, APPROVE TEXT, REJECT TEXT, SENDTOEDIT TEXT,
  LSTMODBY TEXT, LSTMODDT TEXT, LSTAPPRVDBY TEXT, LSTAPPRVDDT TEXT, CRTDBY TEXT, CRTDDT TEXT, PRIMARY KEY (BrID, PrdID, AcctID, DocTypeID));
CREATE TABLE IF NOT EXISTS LON_tDocDetails_H AS SELECT * FROM LON_tDocDetails WHERE 0;
-- The payout types (kept by the payouts module; the tests and example/seed.sql add rows): the credit product and ledger (C or D) of each.
CREATE TABLE IF NOT EXISTS SAM_tPayOutType (PayOutType TEXT PRIMARY KEY, PayOutTypeName TEXT, CrPrdID TEXT, AmtLdgr TEXT);
-- The payouts of a loan account (OM_AcctPayOuts), a row per PayOutID, with the history of the approved ones.
CREATE TABLE IF NOT EXISTS SAM_tAcctPayOuts (BrID TEXT, PrdID TEXT, AcctID TEXT, PayOutID TEXT, PayOutType TEXT, PayOutBrID TEXT, PayOutPrdID TEXT, PayOutAcctID TEXT,
  CreditPercentage TEXT, Remove TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID, PayOutID));
CREATE TABLE IF NOT EXISTS SAM_tAcctPayOuts_H AS SELECT * FROM SAM_tAcctPayOuts WHERE 0;
-- Issue 7: post-dated cheques. SAM_tPDC holds a loan account's cheques, one row a cheque; Status O open, C cancelled, P presented.
CREATE TABLE IF NOT EXISTS SAM_tPDC (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, ChequeNo TEXT NOT NULL, ChequeDt TEXT, ChequeAmt TEXT,
  BankName TEXT, ChqType TEXT, Status TEXT, ChqTransDt TEXT, CancelDt TEXT, Approved TEXT, SendToEdit TEXT, LSTMODBY TEXT, LSTMODDT TEXT, LSTAPPRVDBY TEXT, LSTAPPRVDDT TEXT,
  PRIMARY KEY (BrID, PrdID, AcctID, ChequeNo));
CREATE TABLE IF NOT EXISTS SAM_tPDC_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, ChequeNo TEXT, ChequeDt TEXT, ChequeAmt TEXT,
  BankName TEXT, Status TEXT, ChqTransDt TEXT, CancelDt TEXT, Approved TEXT, SendToEdit TEXT, LSTMODBY TEXT, LSTMODDT TEXT, LSTAPPRVDBY TEXT, LSTAPPRVDDT TEXT);
-- A cheque's date (dd/mm/yyyy) lies within six months of the current date (V007).
INSERT INTO LON_tBRRule (TblName, OprTag, RuleSql, MsgCode, MsgParam) SELECT 'SAM_tPDC', '*',
  'SELECT COALESCE(@ChequeDt, '''') = '''' OR date(substr(@ChequeDt, 7, 4) || ''-'' || substr(@ChequeDt, 4, 2) || ''-'' || substr(@ChequeDt, 1, 2)) BETWEEN date(''now'', ''-6 months'') AND date(''now'', ''+6 months'')',
  'V007', 'Cheque date|six months from current date.'
  WHERE NOT EXISTS (SELECT 1 FROM LON_tBRRule WHERE TblName = 'SAM_tPDC' AND MsgCode = 'V007');
-- List items: the loan accounts that hold approved cheques.
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('PDCAcct', 'SELECT DISTINCT BrID || ''|'' || PrdID || ''|'' || AcctID AS ItemCode, AcctID AS ItemDesc FROM SAM_tPDC WHERE Approved = ''Y'' ORDER BY 1');
-- A batch of cheques presented for collection, and the bills it posted (BRS_DAL.DAL_BillsEnty).
CREATE TABLE IF NOT EXISTS SAM_tPDCBatch (BrID TEXT NOT NULL, FromChqDt TEXT NOT NULL, ToChqDt TEXT NOT NULL, ProcessDt TEXT, Type TEXT, BRSPrdId TEXT, BRSAcctId TEXT,
  TotalChequeAmount TEXT, ToChequeNo TEXT, Approved TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LSTAPPRVDBY TEXT, LSTAPPRVDDT TEXT, PRIMARY KEY (BrID, FromChqDt, ToChqDt));
CREATE TABLE IF NOT EXISTS BRS_tBillsReceivDet (BRDID TEXT, BrID TEXT, ChqBrID TEXT, PrdID TEXT, AcctID TEXT, ChequeNo TEXT, ChequeDt TEXT, ChequeAmt TEXT, BankName TEXT,
  ProcessDt TEXT, FromChqDt TEXT, ToChqDt TEXT, BRSPrdId TEXT, BRSAcctId TEXT, PostedBy TEXT, MnuID TEXT);
-- An employer's cheque for its staff's loans (the EMP and NEW screens), and the link of a company's staff to their loan accounts (bills module).
CREATE TABLE IF NOT EXISTS SAM_tPDCInstr (BrID TEXT NOT NULL, Instrno TEXT NOT NULL, ProcessDt TEXT NOT NULL, CMPID TEXT NOT NULL, DraweeBank TEXT, BranchName TEXT, MICRNo TEXT,
  ChequeType TEXT, TotalChequeNo TEXT, BRSPrdId TEXT, BRSAcctId TEXT, TotalChequeAmount TEXT, ToChequeNo TEXT, Approved TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT,
  LSTAPPRVDBY TEXT, LSTAPPRVDDT TEXT, PRIMARY KEY (BrID, Instrno, ProcessDt, CMPID));
CREATE TABLE IF NOT EXISTS BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink TEXT NOT NULL, CmpName TEXT, BrID TEXT NOT NULL, PRDID TEXT NOT NULL, AcctID TEXT NOT NULL,
  AcctName TEXT, StaffNo TEXT, InstAmt TEXT, PRIMARY KEY (BRID_BRS_tInstrAcctLink, BrID, PRDID, AcctID));
-- Issue 3: masters of asset class, charges, document type, inspection, interest, special rate, security and jewel market rate.
CREATE TABLE IF NOT EXISTS LON_tAssetClass (AssetCode TEXT PRIMARY KEY, AssetDesc TEXT, SecAmtChk TEXT, SecPercentLBound TEXT, SecPercentUBound TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tAssetClass_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, AssetCode TEXT, AssetDesc TEXT, SecAmtChk TEXT, SecPercentLBound TEXT,
  SecPercentUBound TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tCharge (ChargeId TEXT PRIMARY KEY, ChargeName TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tCharge_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, ChargeId TEXT, ChargeName TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tDocumentType (DocCode TEXT PRIMARY KEY, DocName TEXT, HighLevel TEXT, LowLevel TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tDocumentType_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, DocCode TEXT, DocName TEXT, HighLevel TEXT, LowLevel TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tInsHead (InsCode TEXT PRIMARY KEY, InsCatg TEXT, TopLvl TEXT, LowLevel TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tInsHead_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, InsCode TEXT, InsCatg TEXT, TopLvl TEXT, LowLevel TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tSplRateMst (SplRateID TEXT PRIMARY KEY, SplRateName TEXT, HighLevel TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tSplRateMst_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, SplRateID TEXT, SplRateName TEXT, HighLevel TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tJLRate (PrdID TEXT NOT NULL, BusnsDt TEXT NOT NULL, JLMrktRate TEXT, IgnoreRate TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT,
  PRIMARY KEY (BusnsDt, PrdID));
CREATE TABLE IF NOT EXISTS LON_tJLRate_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, PrdID TEXT, BusnsDt TEXT, JLMrktRate TEXT, IgnoreRate TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
-- A new jewel market rate needs a date and product without one (V034); a rate to modify must exist (V035).
INSERT INTO LON_tBRRule (TblName, OprTag, RuleSql, MsgCode, MsgParam)
  SELECT 'LON_tJLRate', 'N', 'SELECT NOT EXISTS (SELECT 1 FROM LON_tJLRate WHERE BusnsDt = @BusnsDt AND PrdID = @PrdID)', 'V034', 'Market rate|business date'
  WHERE NOT EXISTS (SELECT 1 FROM LON_tBRRule WHERE TblName = 'LON_tJLRate' AND OprTag = 'N');
INSERT INTO LON_tBRRule (TblName, OprTag, RuleSql, MsgCode, MsgParam)
  SELECT 'LON_tJLRate', 'M', 'SELECT EXISTS (SELECT 1 FROM LON_tJLRate WHERE BusnsDt = @BusnsDt AND PrdID = @PrdID)', 'V035', 'Market rate|business date'
  WHERE NOT EXISTS (SELECT 1 FROM LON_tBRRule WHERE TblName = 'LON_tJLRate' AND OprTag = 'M');
CREATE TABLE IF NOT EXISTS LON_tSecMaster (SecCode TEXT PRIMARY KEY, SecName TEXT, TopLevel TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tSecMaster_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, SecCode TEXT, SecName TEXT, TopLevel TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('SecMaster', 'SELECT SecCode AS ItemCode, SecName AS ItemDesc FROM LON_tSecMaster WHERE Approved = ''Y'' ORDER BY SecCode');
CREATE TABLE IF NOT EXISTS LON_tInterestMst (CODE TEXT PRIMARY KEY, DESCR TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tInterestMst_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, CODE TEXT, DESCR TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('InterestMaster', 'SELECT CODE AS ItemCode, DESCR AS ItemDesc FROM LON_tInterestMst WHERE Approved = ''Y'' ORDER BY CODE');
