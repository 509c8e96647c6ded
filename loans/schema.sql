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
-- Issue 10: loan account creation (OM_AcctCreation).
-- The loan group each screen routes on, and the product each menu opens.
CREATE TABLE IF NOT EXISTS LON_tScrGroup (ScrID TEXT PRIMARY KEY, GroupID TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS LON_tMnuPrd (MnuID TEXT PRIMARY KEY, PrdID TEXT NOT NULL);
-- A product's charges (a percentage of the sanctioned amount, at least MinAmt) and an account's.
CREATE TABLE IF NOT EXISTS LON_tPrdCharge (PrdID TEXT NOT NULL, ChargeID TEXT NOT NULL, ChrgPerc REAL, MinAmt REAL, PRIMARY KEY (PrdID, ChargeID));
CREATE TABLE IF NOT EXISTS LON_tAcctCharges (BrID TEXT, PrdID TEXT, AcctID TEXT, ChargeID TEXT, APPROVE TEXT, SENDTOEDIT TEXT, CRTDBY TEXT, CRTDDT TEXT);
-- Gold-loan items of an account, and the gold market rate in force from a date (ISO).
CREATE TABLE IF NOT EXISTS LON_tJLDetl (BrID TEXT, PrdID TEXT, AcctID TEXT, SeqNo TEXT, Coll_ID TEXT, ItemDesc TEXT, NoOfItems TEXT, GrossWt TEXT, NetWt TEXT,
  ItemValue TEXT, GrdRecStatus TEXT, APPROVE TEXT, SENDTOEDIT TEXT, CRTDBY TEXT, CRTDDT TEXT);
CREATE TABLE IF NOT EXISTS LON_tJLRate (PrdID TEXT NOT NULL, EffDt TEXT NOT NULL, JLMrktRate TEXT, IgnorePer TEXT, PRIMARY KEY (PrdID, EffDt));
-- Rates: a product's slabs from a date (ISO), the special rates added to them, and the rate each account got.
CREATE TABLE IF NOT EXISTS LON_tIntSlab (PrdID TEXT NOT NULL, EffDate TEXT NOT NULL, FromAmt REAL, ToAmt REAL, FromMonths REAL, ToMonths REAL, ROI REAL);
CREATE TABLE IF NOT EXISTS LON_tSplRate (SplRateID TEXT PRIMARY KEY, SplRateDesc TEXT, Rate REAL);
CREATE TABLE IF NOT EXISTS LON_tIntRateDetl (BrID TEXT, PrdID TEXT, AcctID TEXT, EffDate TEXT, GrossROI REAL, NetROI REAL, BusnsDt TEXT, CrtdBy TEXT);
-- Interest parameters: a product's (an XML with the row ITEMDET) and an account's, with their history.
CREATE TABLE IF NOT EXISTS LON_tPrdIntParam (PrdID TEXT PRIMARY KEY, ParamXml TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS LON_tActIntParam (BrID TEXT, PrdID TEXT, AcctID TEXT, ParamXml TEXT, PrdParamXml TEXT, Approved TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tActIntParam_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, ParamXml TEXT, PrdParamXml TEXT, Approved TEXT, LnkID INTEGER);
-- The deposit products a loan against deposit may lend on.
CREATE TABLE IF NOT EXISTS LON_tLODDepPrd (LnPrdID TEXT NOT NULL, DepPrdID TEXT NOT NULL, DepPrdDesc TEXT, PRIMARY KEY (LnPrdID, DepPrdID));
-- Postings of gold loans (disbursement, cash paid on a renewal).
CREATE TABLE IF NOT EXISTS LON_tTxn (TxnID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, TxnDt TEXT, Kind TEXT, Amount REAL, CrtdBy TEXT);
-- The parameters of a report in their order, read from the screen data (section D) or its environment (H).
CREATE TABLE IF NOT EXISTS LON_tRptParam (RptCode TEXT NOT NULL, ParamOrder INTEGER NOT NULL, ParameterName TEXT, ParamTblName TEXT, ParameterField TEXT, ParamSection TEXT,
  PRIMARY KEY (RptCode, ParamOrder));
INSERT OR IGNORE INTO LON_tScrGroup VALUES ('LSDL', 'DL'), ('LSJL', 'JL'), ('LSJLS', 'JL'), ('LSJLB', 'JL'), ('LSLOD', 'LOD'), ('LSCCR', 'CCR'), ('LS11', 'JL'), ('LS14', 'JL'), ('LS15', 'JL');
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('SplRt', 'SELECT SplRateID AS ItemCode, SplRateDesc AS ItemDesc FROM LON_tSplRate ORDER BY SplRateID'),
  ('AChrg', 'SELECT ChargeID AS ItemCode, ChargeID AS ItemDesc FROM LON_tPrdCharge WHERE PrdID = @p_PrdID ORDER BY ChargeID');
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
-- Issue 11: repayment schedule revisions (OM_AcctSchDetl). A revision RevID of a loan account: its date, purpose, revised amount, tenure,
-- expiry and rate variance, the installment amounts, the rate record it took (IRId, IRSrc); dates as the screen writes them (dd-MM-yyyy).
CREATE TABLE IF NOT EXISTS LON_tAcctSchDetl (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, RevID TEXT NOT NULL, RevDate TEXT, EffDate TEXT, PurPose TEXT,
  RevType TEXT, RevLnAmt TEXT, RevDays TEXT, RevMonths TEXT, RevExpDate TEXT, RevIntVariance TEXT, RevIntVarRate TEXT, conEMI TEXT, EMiNew TEXT, EFI TEXT, PrinRepayamt TEXT,
  FirstmonInstAmt TEXT, RestMonInstAmt TEXT, IntRepayType TEXT, IRId TEXT, IRSrc TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT,
  PRIMARY KEY (BrID, PrdID, AcctID, RevID));
CREATE TABLE IF NOT EXISTS LON_tAcctSchDetl_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, RevID TEXT, RevDate TEXT, EffDate TEXT, PurPose TEXT,
  RevType TEXT, RevLnAmt TEXT, RevDays TEXT, RevMonths TEXT, RevExpDate TEXT, RevIntVariance TEXT, RevIntVarRate TEXT, conEMI TEXT, EMiNew TEXT, EFI TEXT, PrinRepayamt TEXT,
  FirstmonInstAmt TEXT, RestMonInstAmt TEXT, IntRepayType TEXT, IRId TEXT, IRSrc TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
