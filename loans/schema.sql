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
-- Loan account creation (OM_AcctCreation).
-- A product's charges (a percentage of the sanctioned amount, at least MinAmt) and an account's.
CREATE TABLE IF NOT EXISTS LON_tPrdCharge (PrdID TEXT NOT NULL, ChargeID TEXT NOT NULL, ChrgPerc REAL, MinAmt REAL, PRIMARY KEY (PrdID, ChargeID));
CREATE TABLE IF NOT EXISTS LON_tAcctCharges (BrID TEXT, PrdID TEXT, AcctID TEXT, ChargeID TEXT, APPROVE TEXT, SENDTOEDIT TEXT, CRTDBY TEXT, CRTDDT TEXT);
-- Gold-loan items of an account (the gold market rate is LON_tJLRate of the market rate screen).
CREATE TABLE IF NOT EXISTS LON_tJLDetl (BrID TEXT, PrdID TEXT, AcctID TEXT, SeqNo TEXT, Coll_ID TEXT, ItemDesc TEXT, NoOfItems TEXT, GrossWt TEXT, NetWt TEXT,
  ItemValue TEXT, GrdRecStatus TEXT, APPROVE TEXT, SENDTOEDIT TEXT, CRTDBY TEXT, CRTDDT TEXT);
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
-- The account creation screen's own menus (their product is in example/seed.sql): M11 needs approval, M12 writes at once.
INSERT OR IGNORE INTO FRW_tMenu VALUES ('M11', 'Y'), ('M12', 'N');
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('SplRt', 'SELECT SplRateID AS ItemCode, SplRateDesc AS ItemDesc FROM LON_tSplRate ORDER BY SplRateID'),
  ('AChrg', 'SELECT ChargeID AS ItemCode, ChargeID AS ItemDesc FROM LON_tPrdCharge WHERE PrdID = @p_PrdID ORDER BY ChargeID');
-- A product's account settings (the product module's): how accounts are numbered (AutoGenPurp), the default period, rate deviation, renewals.
CREATE TABLE IF NOT EXISTS LON_tPrdParam (PrdID TEXT PRIMARY KEY, AutoGenPurp TEXT, PerdAllowOverride TEXT, LnPeriodYrs TEXT, LnPeriodMns TEXT, LnPeriodDays TEXT,
  IsIntDev TEXT, LODIntDev TEXT, LODEligPerc TEXT, MoratoriumFlag TEXT, Renewal INTEGER);
-- A customer's particulars (the customer module's): Status "A" is active.
CREATE TABLE IF NOT EXISTS CUS_tCusDetl (CusID TEXT PRIMARY KEY, BrID TEXT, MemLName TEXT, SurType TEXT, MemFatHusLName TEXT, MemId TEXT, DOB TEXT, WhetherRepatriate TEXT, Status TEXT);
-- The loan application print of the account screen (jewel finance product 73, others): the parameters in their order and the report's query.
INSERT OR IGNORE INTO LON_tRptParam VALUES ('JwlLnApp', 1, 'BrID', 'LON_tInstEnt', 'BrID', 'D'), ('JwlLnApp', 2, 'PrdID', 'LON_tInstEnt', 'PrdID', 'D'),
  ('JwlLnApp', 3, 'AcctID', 'LON_tInstEnt', 'AcctID', 'D'), ('JwlLnApp', 4, 'UsrID', '', 'evUsrId', 'H'),
  ('JFinLnAppln', 1, 'BrID', 'LON_tInstEnt', 'BrID', 'D'), ('JFinLnAppln', 2, 'PrdID', 'LON_tInstEnt', 'PrdID', 'D'),
  ('JFinLnAppln', 3, 'AcctID', 'LON_tInstEnt', 'AcctID', 'D'), ('JFinLnAppln', 4, 'UsrID', '', 'evUsrId', 'H');
INSERT OR IGNORE INTO LON_tReport SELECT c, 'SELECT i.BrID, i.PrdID, i.AcctID, i.CusID, i.MemLName, i.SanctionDt, i.SanctionAmt, i.TenureMonths, i.TotNoOfJLItems, i.TotNetWt, ' ||
  'i.TotJLValue, @UsrID AS PrintedBy FROM LON_tInstEnt i WHERE i.BrID = @BrID AND i.PrdID = @PrdID AND i.AcctID = @AcctID'
  FROM (SELECT 'JwlLnApp' AS c UNION SELECT 'JFinLnAppln');
-- Suit, SARFAESI, provision, ERT, AMC, documents, special settlement and payout screens.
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
-- The products that take an acknowledgement of debt (AOD), and the documents held for a loan account, a row per document type (OM_LonDocDetl), with a copy at each approval.
CREATE TABLE IF NOT EXISTS LON_tAODPrd (PrdID TEXT PRIMARY KEY);
CREATE TABLE IF NOT EXISTS LON_tDocDetails (BrID TEXT, PrdID TEXT, AcctID TEXT, DocTypeID TEXT, DocRecDt TEXT, ExpDate TEXT, APPROVE TEXT, REJECT TEXT, SENDTOEDIT TEXT,
  LSTMODBY TEXT, LSTMODDT TEXT, LSTAPPRVDBY TEXT, LSTAPPRVDDT TEXT, CRTDBY TEXT, CRTDDT TEXT, PRIMARY KEY (BrID, PrdID, AcctID, DocTypeID));
CREATE TABLE IF NOT EXISTS LON_tDocDetails_H AS SELECT * FROM LON_tDocDetails WHERE 0;
-- The payout types (kept by the payouts module; the tests and example/seed.sql add rows): the credit product and ledger (C or D) of each.
CREATE TABLE IF NOT EXISTS SAM_tPayOutType (PayOutType TEXT PRIMARY KEY, PayOutTypeName TEXT, CrPrdID TEXT, AmtLdgr TEXT);
-- The payouts of a loan account (OM_AcctPayOuts), a row per PayOutID, with the history of the approved ones.
CREATE TABLE IF NOT EXISTS SAM_tAcctPayOuts (BrID TEXT, PrdID TEXT, AcctID TEXT, PayOutID TEXT, PayOutType TEXT, PayOutBrID TEXT, PayOutPrdID TEXT, PayOutAcctID TEXT,
  CreditPercentage TEXT, Remove TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID, PayOutID));
CREATE TABLE IF NOT EXISTS SAM_tAcctPayOuts_H AS SELECT * FROM SAM_tAcctPayOuts WHERE 0;
-- Security, collateral, guarantor, insurance and advance screens.
-- The mortgage details of a loan account (OM_LoanMort).
CREATE TABLE IF NOT EXISTS LON_tLoanMort (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, MortBy TEXT, DODeedDt TEXT, DOCDt TEXT, DOMDt TEXT,
  EcumFrmDt TEXT, EcumToDt TEXT, FurEcumFrmDt TEXT, FurEcumToDt TEXT, Pincode TEXT, DocType TEXT, SubReg TEXT, DocNum TEXT, District TEXT, Taluka TEXT,
  LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tLoanMort_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, MortBy TEXT, DODeedDt TEXT, DOCDt TEXT,
  DOMDt TEXT, EcumFrmDt TEXT, EcumToDt TEXT, FurEcumFrmDt TEXT, FurEcumToDt TEXT, Pincode TEXT, DocType TEXT, SubReg TEXT, DocNum TEXT, District TEXT, Taluka TEXT,
  LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('LoanMort', 'SELECT AcctID AS ItemCode, MortBy AS ItemDesc FROM LON_tLoanMort ORDER BY AcctID');
-- The security valuation of a loan account (OM_LON_SecValue).
CREATE TABLE IF NOT EXISTS LON_tSecValue (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, SecID TEXT, PropID TEXT, RezVal TEXT, DMSEC TEXT,
  DSSEC TEXT, Bulk TEXT, Latitude TEXT, Longitude TEXT, Satis TEXT, CBOTypofProperty TEXT, CBOTypeOfTrans TEXT, TXTBuilderName TEXT, TXTProjectName TEXT,
  TXTSpecify TEXT, CBOCommercial TEXT, CBOIndHouse TEXT, CBOVacant TEXT, Attach TEXT, Property TEXT, Marketval TEXT, MarBui TEXT, Asondate TEXT, Updateon TEXT,
  LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tSecValue_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, SecID TEXT, PropID TEXT, RezVal TEXT,
  DMSEC TEXT, DSSEC TEXT, Bulk TEXT, Latitude TEXT, Longitude TEXT, Satis TEXT, CBOTypofProperty TEXT, CBOTypeOfTrans TEXT, TXTBuilderName TEXT,
  TXTProjectName TEXT, TXTSpecify TEXT, CBOCommercial TEXT, CBOIndHouse TEXT, CBOVacant TEXT, Attach TEXT, Property TEXT, Marketval TEXT, MarBui TEXT,
  Asondate TEXT, Updateon TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('SecValue', 'SELECT AcctID AS ItemCode, RezVal AS ItemDesc FROM LON_tSecValue ORDER BY AcctID');
-- The insurance policy of a loan account (OM_LON_Insurance).
CREATE TABLE IF NOT EXISTS LON_tInsurance (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, cusid TEXT, Acctname TEXT, Accstatus TEXT,
  Sancdate TEXT, Disbstat TEXT, Lontenure TEXT, Expdate TEXT, Insuexecby TEXT, Comminu TEXT, Loanroi TEXT, Loanemi TEXT, Policynatur TEXT, Policover
  TEXT, Insurtype TEXT, Polino TEXT, policer TEXT, Polibene TEXT, Policostdt TEXT, Policoendt TEXT, Poliprstdt TEXT, Poliprendt TEXT, Lstprpaidt TEXT,
  Lstnxtdudt TEXT, Preamt TEXT, Gsttax TEXT, Toprem TEXT, Prpayfr TEXT, Polinomi TEXT, Popapar TEXT, Addicovdet TEXT, Addrdetail TEXT, Processedby TEXT,
  ID TEXT, contdet TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tInsurance_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, cusid TEXT, Acctname TEXT,
  Accstatus TEXT, Sancdate TEXT, Disbstat TEXT, Lontenure TEXT, Expdate TEXT, Insuexecby TEXT, Comminu TEXT, Loanroi TEXT, Loanemi TEXT, Policynatur
  TEXT, Policover TEXT, Insurtype TEXT, Polino TEXT, policer TEXT, Polibene TEXT, Policostdt TEXT, Policoendt TEXT, Poliprstdt TEXT, Poliprendt TEXT,
  Lstprpaidt TEXT, Lstnxtdudt TEXT, Preamt TEXT, Gsttax TEXT, Toprem TEXT, Prpayfr TEXT, Polinomi TEXT, Popapar TEXT, Addicovdet TEXT, Addrdetail TEXT,
  Processedby TEXT, ID TEXT, contdet TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('Insurance', 'SELECT AcctID AS ItemCode, Polino AS ItemDesc FROM LON_tInsurance ORDER BY AcctID');
-- The valuations of a security (OM_SecurityValuation); valuation ids come from sequence SECD.
CREATE TABLE IF NOT EXISTS LON_tSecValuation (ValuationID TEXT PRIMARY KEY, BrID TEXT, PrdId TEXT, AcctID TEXT, SecID TEXT, Market_Value TEXT, Realize_Value TEXT,
  Appraisal_Value TEXT, GuideLine_Value TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tSecValuation_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, ValuationID TEXT, BrID TEXT, PrdId TEXT, AcctID TEXT, SecID TEXT,
  Market_Value TEXT, Realize_Value TEXT, Appraisal_Value TEXT, GuideLine_Value TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('SecValuation', 'SELECT ValuationID AS ItemCode, SecID AS ItemDesc FROM LON_tSecValuation WHERE Approved = ''Y'' ORDER BY ValuationID');
-- The advocates (OM_AdvDetl); advocate ids come from sequence AdvId, their addresses are SAM_tAddDetl rows of purpose AdvId.
CREATE TABLE IF NOT EXISTS SAM_tAdvDetl (AdvId TEXT PRIMARY KEY, BrID TEXT, AdvLName TEXT, Approve TEXT, Reject TEXT, SendToEdit TEXT, LstApprvdBy TEXT,
  LstApprvdDt TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tAdvDetl_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, AdvId TEXT, BrID TEXT, AdvLName TEXT, Approve TEXT, Reject TEXT,
  SendToEdit TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('Advocate', 'SELECT AdvId AS ItemCode, AdvLName AS ItemDesc FROM SAM_tAdvDetl WHERE Approve = ''Y'' ORDER BY AdvId');
-- The guarantors of loan accounts (OM_GuarDetl): a link per account and guarantor, the guarantor's worth, and copies of an account's links per approval (HistNo).
CREATE TABLE IF NOT EXISTS LON_tGuarAcctLink (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, GuarID TEXT NOT NULL, Approved TEXT, SendToEdit TEXT,
  LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID, GuarID));
CREATE TABLE IF NOT EXISTS LON_tGuarAcctLink_H (HistNo INTEGER, BrID TEXT, PrdID TEXT, AcctID TEXT, GuarID TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tGuarDetl (GuarID TEXT PRIMARY KEY, CusID TEXT, Dateofvalue TEXT, CurrentWorth TEXT, SurityType TEXT, Approved TEXT, SendToEdit TEXT,
  LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('Guarantor', 'SELECT g.GuarID AS ItemCode, c.AccountName AS ItemDesc FROM LON_tGuarDetl g LEFT JOIN CUS_tCusMst c ON c.CusID = g.CusID WHERE g.Approved = ''Y'' ORDER BY g.GuarID');
-- The collaterals of loan accounts (OM_CollDetl): a link per account and collateral, the collateral (ids from sequence COLT) and its documents;
-- each approval copies the account's links and collaterals under a new HistNo.
CREATE TABLE IF NOT EXISTS LON_tCollatAcctLink (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, Coll_ID TEXT NOT NULL, Approved TEXT, SendToEdit TEXT,
  LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID, Coll_ID));
CREATE TABLE IF NOT EXISTS LON_tCollatAcctLink_H (HistNo INTEGER, BrID TEXT, PrdID TEXT, AcctID TEXT, Coll_ID TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tCollatDetl (Coll_ID TEXT PRIMARY KEY, CollType TEXT, SecCode TEXT, InsurReq TEXT, SecWorth TEXT, Margin TEXT,
  Value_per_Unit TEXT, PledgeToBank TEXT, PledgeToOthIns TEXT, InsurAmt TEXT, InsurPremAmt TEXT, Income TEXT, FaceValue TEXT, SurrenderValue TEXT,
  ArticleValue TEXT, TotValue TEXT, ValueOfStock TEXT, SalesTrnOver TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tCollatDetl_H (HistNo INTEGER, Coll_ID TEXT, CollType TEXT, SecCode TEXT, InsurReq TEXT, SecWorth TEXT, Margin TEXT,
  Value_per_Unit TEXT, PledgeToBank TEXT, PledgeToOthIns TEXT, InsurAmt TEXT, InsurPremAmt TEXT, Income TEXT, FaceValue TEXT, SurrenderValue TEXT,
  ArticleValue TEXT, TotValue TEXT, ValueOfStock TEXT, SalesTrnOver TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tCollatDocuments (Coll_ID TEXT NOT NULL, SeqNo TEXT NOT NULL, DocName TEXT, PRIMARY KEY (Coll_ID, SeqNo));
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('Collateral', 'SELECT d.Coll_ID AS ItemCode, d.CollType AS ItemDesc FROM LON_tCollatDetl d WHERE d.Approved = ''Y'' ORDER BY d.Coll_ID');
-- The security details kept for TDS of a loan account (OM_LON_SecTDS).
CREATE TABLE IF NOT EXISTS LON_tSecTDS (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, SecId TEXT, PropId TEXT, RezVal TEXT, LstModBy TEXT, LstModDt TEXT,
  PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tSecTDS_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, SecId TEXT, PropId TEXT, RezVal TEXT,
  LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('SecTDS', 'SELECT AcctID AS ItemCode, SecId AS ItemDesc FROM LON_tSecTDS ORDER BY AcctID');
-- Claims, their exports, and the demand screens.
-- The claims of the claim screens (dates as yyyy-MM-dd); an export records each claim it wrote to a file.
CREATE TABLE IF NOT EXISTS LON_tClaim (ClaimID TEXT PRIMARY KEY, BrID TEXT, PrdID TEXT, AcctID TEXT, TxnType TEXT, TxnDt TEXT, Payee TEXT, Amount TEXT);
CREATE TABLE IF NOT EXISTS LON_tClaimExport (ExportID INTEGER PRIMARY KEY AUTOINCREMENT, ClaimID TEXT, BrID TEXT, FileName TEXT, ExportedBy TEXT, ExportedDt TEXT);
-- The approval of claims in bulk (OM_Mult_DEP_APPROVAL): Status C sent by the maker, A approved, R_1 or R_2 rejected.
CREATE TABLE IF NOT EXISTS LON_tClaimApprv (ClaimID TEXT PRIMARY KEY, BrID TEXT, Status TEXT, MkrBy TEXT, MkrDt TEXT, ChkBy TEXT, ChkDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('ClaimTxnType', 'SELECT DISTINCT TxnType AS ItemCode, TxnType AS ItemDesc FROM LON_tClaim ORDER BY TxnType');
-- Demands raised on a loan account (OM_DemandCharges, OM_ManualLoanDemand): a header and its charge lines; an
-- approved write keeps a copy of both in the history (HistID). SendToEdit is "Y" while a write waits for approval, "R" after a rejection.
CREATE TABLE IF NOT EXISTS LON_tDemandHdr (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, DemandHdrID TEXT NOT NULL, BusnDt TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID, DemandHdrID));
CREATE TABLE IF NOT EXISTS LON_tDemandHdr_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, DemandHdrID TEXT, BusnDt TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tDemandDet (BrID TEXT, PrdID TEXT, AcctID TEXT, DemandHdrID TEXT, ChargeID TEXT, OptnType TEXT, OptnTypeID TEXT, DemAmt TEXT);
CREATE TABLE IF NOT EXISTS LON_tDemandDet_H (HistID INTEGER, ChargeID TEXT, OptnType TEXT, OptnTypeID TEXT, DemAmt TEXT);
-- The charges of a product: a fixed amount and a percentage of a base amount; only an active charge may be demanded.
CREATE TABLE IF NOT EXISTS LON_tPrdChrg (PrdID TEXT, ChargeID TEXT, ChrgDesc TEXT, OptnType TEXT, OptnTypeID TEXT, FixedAmt TEXT, ChrgPct TEXT, IsActive TEXT,
  PRIMARY KEY (PrdID, ChargeID));
-- The demand option types of a product.
CREATE TABLE IF NOT EXISTS LON_tDmdOptn (PrdID TEXT, OptnType TEXT, OptnDesc TEXT, PRIMARY KEY (PrdID, OptnType));
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('DemandCharge', 'SELECT DISTINCT ChargeID AS ItemCode, ChrgDesc AS ItemDesc FROM LON_tPrdChrg WHERE IsActive = ''Y'' ORDER BY ChargeID');
-- Post-dated cheques. SAM_tPDC holds a loan account's cheques, one row a cheque; Status O open, C cancelled, P presented.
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
-- Masters of asset class, charges, document type, inspection, interest, special rate, security and jewel market rate.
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
CREATE TABLE IF NOT EXISTS LON_tSecMaster_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, SecCode TEXT, SecName TEXT, TopLevel TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('SecMaster', 'SELECT SecCode AS ItemCode, SecName AS ItemDesc FROM LON_tSecMaster WHERE Approved = ''Y'' ORDER BY SecCode');
CREATE TABLE IF NOT EXISTS LON_tInterestMst (CODE TEXT PRIMARY KEY, DESCR TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tInterestMst_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, CODE TEXT, DESCR TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('InterestMaster', 'SELECT CODE AS ItemCode, DESCR AS ItemDesc FROM LON_tInterestMst WHERE Approved = ''Y'' ORDER BY CODE');
-- Account status, sanction and limit screens.
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('LoanProduct', 'SELECT PrdID AS ItemCode, PrdDesc AS ItemDesc FROM LON_tPrdMst ORDER BY PrdID');
-- Which screens (ScrID) or menus (MnuID) keep history of their changes; "*" stands for any.
CREATE TABLE IF NOT EXISTS LON_tHistReq (ScrID TEXT NOT NULL, MnuID TEXT NOT NULL, HistReq TEXT NOT NULL, PRIMARY KEY (ScrID, MnuID));
INSERT OR IGNORE INTO LON_tHistReq VALUES ('*', '*', 'Y');
-- A change to a loan account (fetched or written in mode M) needs the account to exist.
INSERT INTO LON_tBRRule (TblName, OprTag, RuleSql, MsgCode, MsgParam) SELECT 'LON_tInstEnt', 'M',
  'SELECT 1 FROM LON_tInstEnt WHERE BrID = @BrID AND PrdID = @PrdID AND AcctID = @AcctID', 'V023', 'Account'
  WHERE NOT EXISTS (SELECT 1 FROM LON_tBRRule WHERE TblName = 'LON_tInstEnt' AND OprTag = 'M' AND MsgCode = 'V023');
-- The defaulters list (DAL_DefaultersLst): a customer on it and the defaults recorded against him; history copies by HistID.
CREATE TABLE IF NOT EXISTS LON_tDefaultersList (CusID TEXT PRIMARY KEY, Remarks TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tDefaultersDetl (CusID TEXT NOT NULL, SlNo INTEGER NOT NULL, AcctID TEXT, DefaultDt TEXT, DefaultAmt TEXT, PRIMARY KEY (CusID, SlNo));
CREATE TABLE IF NOT EXISTS LON_tDefaultersList_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, CusID TEXT, Remarks TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tDefaultersDetl_H (HistID INTEGER NOT NULL, CusID TEXT, SlNo INTEGER, AcctID TEXT, DefaultDt TEXT, DefaultAmt TEXT);
-- Limit cancellations and part payments of loan accounts (DAL_LON_CancelLmt), one per account; history copies by HistID.
CREATE TABLE IF NOT EXISTS LON_tLmtCancel (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, Purpose TEXT, SancAmt TEXT, LnAmt TEXT, EMI TEXT, ROI TEXT, Tenure TEXT,
  LnCancelAmt TEXT, RevTenure TEXT, RevEMI TEXT, OsAmt TEXT, SchOsAmt TEXT, SchBeginDt TEXT, Approved TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tLmtCancel_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, Purpose TEXT, SancAmt TEXT, LnAmt TEXT, EMI TEXT, ROI TEXT,
  Tenure TEXT, LnCancelAmt TEXT, RevTenure TEXT, RevEMI TEXT, OsAmt TEXT, SchOsAmt TEXT, SchBeginDt TEXT, Approved TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('CancelLmtPurpose', 'SELECT ''Limit Cancellation'' AS ItemCode, ''Limit Cancellation'' AS ItemDesc UNION ALL SELECT ''Part Payment'', ''Part Payment''');
-- Product change requests of loan accounts (DAL_LON_Prdchange); history copies by HistID.
CREATE TABLE IF NOT EXISTS LON_tPrdChange (TxnID TEXT, BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, NewPrdID TEXT, Reason TEXT, Attachment TEXT,
  Status TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tPrdChange_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, TxnID TEXT, BrID TEXT, PrdID TEXT, AcctID TEXT, NewPrdID TEXT, Reason TEXT, Attachment TEXT,
  Status TEXT, LstModBy TEXT, LstModDt TEXT);
-- Updates of the effective date and terms of the deposit held as security for a loan account (DAL_Effectivedate_UPD); history copies by HistID.
CREATE TABLE IF NOT EXISTS LON_tEffDtUpd (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, Effectivedt TEXT, DepAmt TEXT, PerdMnth TEXT, MatDt TEXT, ROI TEXT, Freq TEXT,
  MatAmt TEXT, MatAmtChk TEXT, SecId TEXT, PropId TEXT, RezVal TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tEffDtUpd_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, Effectivedt TEXT, DepAmt TEXT, PerdMnth TEXT, MatDt TEXT,
  ROI TEXT, Freq TEXT, MatAmt TEXT, MatAmtChk TEXT, SecId TEXT, PropId TEXT, RezVal TEXT);
-- Repayment schedule revisions (OM_AcctSchDetl). A revision RevID of a loan account: its date, purpose, revised amount, tenure,
-- expiry and rate variance, the installment amounts, the rate record it took (IRId, IRSrc); dates as the screen writes them (dd-MM-yyyy).
CREATE TABLE IF NOT EXISTS LON_tAcctSchDetl (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, RevID TEXT NOT NULL, RevDate TEXT, EffDate TEXT, PurPose TEXT,
  RevType TEXT, RevLnAmt TEXT, RevDays TEXT, RevMonths TEXT, RevExpDate TEXT, RevIntVariance TEXT, RevIntVarRate TEXT, conEMI TEXT, EMiNew TEXT, EFI TEXT, PrinRepayamt TEXT,
  FirstmonInstAmt TEXT, RestMonInstAmt TEXT, IntRepayType TEXT, IRId TEXT, IRSrc TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT,
  PRIMARY KEY (BrID, PrdID, AcctID, RevID));
CREATE TABLE IF NOT EXISTS LON_tAcctSchDetl_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, RevID TEXT, RevDate TEXT, EffDate TEXT, PurPose TEXT,
  RevType TEXT, RevLnAmt TEXT, RevDays TEXT, RevMonths TEXT, RevExpDate TEXT, RevIntVariance TEXT, RevIntVarRate TEXT, conEMI TEXT, EMiNew TEXT, EFI TEXT, PrinRepayamt TEXT,
  FirstmonInstAmt TEXT, RestMonInstAmt TEXT, IntRepayType TEXT, IRId TEXT, IRSrc TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
-- Loan application, in-principle, risk, letter of credit and receipt number screens.
-- The receipts of deposit accounts (made by the deposits module), and the changes of their numbers.
CREATE TABLE IF NOT EXISTS DEP_tDepReceipt (BrID TEXT, PrdID TEXT, AcctID TEXT, ReceiptNo TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS DEP_tDupCertDetl (BrID TEXT, PrdID TEXT, AcctID TEXT, ReceiptNo TEXT, NewReceiptNo TEXT, Remarks TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS DEP_tDupCertDetl_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, ReceiptNo TEXT,
  NewReceiptNo TEXT, Remarks TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('DepProduct', 'SELECT DISTINCT PrdID AS ItemCode, PrdID AS ItemDesc FROM DEP_tDepReceipt WHERE BrID = @p_BrID ORDER BY PrdID');
-- Risk and in-principle assessments; the loan accounts' records they read; risk rates by product and score.
CREATE TABLE IF NOT EXISTS BRS_tInstEnt (BrID TEXT, PrdID TEXT, AcctID TEXT, SeqNo TEXT, OBnkID TEXT, OBrID TEXT, AcctName TEXT, SigAuthority TEXT,
  BnkAcctID TEXT, AcctOpeningDate TEXT, Status TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS BRS_tInstEnt_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, SeqNo TEXT, OBnkID TEXT, OBrID TEXT,
  AcctName TEXT, SigAuthority TEXT, BnkAcctID TEXT, AcctOpeningDate TEXT, Status TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tAcctMIS (AcctID TEXT PRIMARY KEY, occup TEXT, SANC_IIR TEXT, incomeapp TEXT, Purpose TEXT, SANC_LCR TEXT);
CREATE TABLE IF NOT EXISTS LON_tRiskRate (PrdID TEXT, MinScore REAL, MaxScore REAL, RiskRate TEXT);
-- Loan applications and their joint applicants.
CREATE TABLE IF NOT EXISTS LON_tLnApplnReg (BrID TEXT, PrdID TEXT, LANo TEXT, CusID TEXT, MemNo TEXT, Title TEXT, Initial TEXT, MemLName TEXT, ReceiptDate TEXT,
  LnAmt TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, LANo));
CREATE TABLE IF NOT EXISTS LON_tLnApplnReg_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, LANo TEXT, CusID TEXT, MemNo TEXT, Title TEXT,
  Initial TEXT, MemLName TEXT, ReceiptDate TEXT, LnAmt TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tLnApplnRegdetl (BrID TEXT, PrdID TEXT, LANo TEXT, SlNo INTEGER, JointID TEXT, MemberNo TEXT, AppFName TEXT, AppLName TEXT,
  PRIMARY KEY (BrID, PrdID, LANo, SlNo));
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('LoanProduct', 'SELECT PrdID AS ItemCode, PrdDesc AS ItemDesc FROM LON_tPrdMst ORDER BY PrdID');
-- Letters of credit, with the status, transaction and remarks of their last entry.
CREATE TABLE IF NOT EXISTS LON_tLCCreation (BrID TEXT, PrdID TEXT, AcctID TEXT, CustomerID TEXT, BenName TEXT, BenCharges TEXT, BenBankCredit TEXT, TypeOfLC TEXT,
  DateofIssue TEXT, ExpiryDate TEXT, Place TEXT, Country TEXT, Amount TEXT, Variation TEXT, Creditavailwith TEXT, Creditavailby TEXT, Usance TEXT,
  DraftsToBeDrawn TEXT, Deferredpayment TEXT, Partialshipment TEXT, Transshipments TEXT, Shipmentfrom TEXT, Shipmentto TEXT, LatestShipDt TEXT,
  GoodsDescription TEXT, Documents TEXT, Conditions TEXT, PresentedDoc TEXT, Instruction TEXT, Status TEXT, TxnID TEXT, Remarks TEXT, AcctLevelAdd TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT,
  ApprvdBy TEXT, ApprvdDt TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
