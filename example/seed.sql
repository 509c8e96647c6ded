-- Rows from modules outside this project (branches, products, customers, loan accounts, ...), for a try by hand:
--   sqlite3 welnono.db < example/seed.sql   (after a first run through the example has created the tables)
-- Loan account 001/P1/A1 and customer C1 serve several groups of screens, so each is one row here.
-- A loan account for the suit, SARFAESI, provision, ERT, AMC, settlement and payout screens.
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID, CusID, MemLName, SanctionAmt, LnAmt, EMI, ROI, Tenure, Freezed, FreezedDt, OpeningDt, MatAmt, DocID, SendToEdit)
  VALUES ('001', 'P1', 'A1', 'C1', 'Asha Rao', '100000', '80000', '1000', '10', '72', 'N', '', '01/04/2026', '120000', 'D7', 'N');
INSERT OR IGNORE INTO LON_tFAMAsset (BrID, AcctID, Assetname, Dateofpurchase, OCP) VALUES ('001', 'A1', 'Generator', '2024-03-01', '250000');
INSERT OR IGNORE INTO SAM_tBrMst (BrID, BrName) VALUES ('001', 'Main branch');
INSERT OR IGNORE INTO SAM_tPayOutType (PayOutType, PayOutTypeName, CrPrdID, AmtLdgr) VALUES ('T1', 'Own account', 'P1', 'C'), ('T2', 'Other bank', 'P1', 'D');
INSERT OR IGNORE INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('P1', 'Home loan');
INSERT OR IGNORE INTO LON_tAODPrd (PrdID) VALUES ('P1');
INSERT INTO LON_tLnAcctBaln (BrID, PrdID, AcctID, BalnType, BalnAmt) SELECT '001', 'P1', 'A1', 'INT', '4000'
  WHERE NOT EXISTS (SELECT 1 FROM LON_tLnAcctBaln WHERE BrID = '001' AND PrdID = 'P1' AND AcctID = 'A1');
-- Deposit accounts and a general ledger head for the receipt number screens.
INSERT OR IGNORE INTO DEP_tDepReceipt (BrID, PrdID, AcctID, ReceiptNo) VALUES ('001', 'FD', 'A1', 'R100'), ('001', 'FD', 'A2', 'R200');
INSERT OR IGNORE INTO GL_tHeadMst (GLHeadID, GLHeadName) VALUES ('GL01', 'Deposits');
-- Loan accounts' records, products, branches and risk rates for the risk, in-principle and loan application screens.
INSERT OR IGNORE INTO LON_tAcctMIS (AcctID, occup, SANC_IIR, incomeapp, Purpose, SANC_LCR) VALUES ('A1', 'Farmer', '35', '40000', 'House', '70'), ('HL', 'Farmer', '35', '40000', 'House', '70');
INSERT OR IGNORE INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('HL', 'Housing loan');
INSERT OR IGNORE INTO LON_tRiskRate (PrdID, MinScore, MaxScore, RiskRate) VALUES ('HL', 0, 10, 'Low'), ('HL', 10.5, 25, 'High');
INSERT OR IGNORE INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDTYPE, ADDDETL) VALUES ('CUS', 'C1', '', 'HOME', '5 Lake Rd'), ('CUS', 'C2', '', 'HOME', '7 Bay Rd');
-- Rows of the bills module for the post-dated cheque screens: company C1's staff and their loan accounts.
INSERT OR IGNORE INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, CmpName, BrID, PRDID, AcctID, AcctName, StaffNo, InstAmt) VALUES
  ('C1', 'Acme', '001', 'HL', '77', 'Asha', 'S1', '4000'), ('C1', 'Acme', '001', 'HL', '78', 'Ravi', 'S2', '3000');
INSERT OR IGNORE INTO LON_tMnuPrd (MnuID, PrdID) VALUES ('M01', 'LC'), ('M02', 'LC');
INSERT OR IGNORE INTO CUS_tCusMst (CusID, AccountName) VALUES ('C1', 'Asha Rao');
INSERT OR IGNORE INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('LC', 'Letter of credit');
-- Claims of branch 001 (claim screens); loan account A1 of branch 001 (product P1) with a loan amount, its masters, and the product's charge C1 (demand screens).
INSERT OR IGNORE INTO LON_tClaim VALUES ('C1', '001', 'P1', 'A1', 'CLM', '2026-12-01', 'Asha', '1500'), ('C2', '001', 'P1', 'A2', 'CLM', '2026-12-10', 'Ravi', '700');
INSERT OR IGNORE INTO LON_tPrdChrg VALUES ('P1', 'C1', 'Processing fee', 'F', '1', '100', '1', 'Y');
INSERT OR IGNORE INTO LON_tDmdOptn VALUES ('P1', 'F', 'Fixed');
-- A branch, a product, a customer and a loan account for the account status, sanction, defaulters, limit, product change and effective date screens.
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID, MemLName, SanctionAmt, LnAmt, EMI, ROI, Tenure, OsAmt, SchBeginDt, SendToEdit)
  VALUES ('001', 'P1', 'A2', 'Ravi', '100000', '60000', '2000', '10', '36', '55000', '01/01/2026', 'N');
INSERT OR IGNORE INTO Lon_tNachmandate (Uniqueid, BrID, PrdID, AcctID) VALUES ('U100', '001', 'P1', 'A1');
INSERT OR IGNORE INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDTYPE, ADDDETL, APPROVE) VALUES ('CUS', 'C1', '1', 'P', '1 Main Street', 'Y');
INSERT OR IGNORE INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('P2', 'Salary loan');
INSERT OR IGNORE INTO LON_tSecDetl (BrID, PrdID, AcctID, SecID, PropId, RezVal, DepEffDt, DepAmt, PerdMnth, MatDt, ROI, IntFreq, MatAmt)
  VALUES ('001', 'P1', 'A1', 'S1', 'PR1', '90000', '01/01/2026', '100000', '12', '01/01/2027', '7', 'Q', '107000');
-- A customer with an address, a deposit, and the products of the account creation screen
-- (11 demand loan on its menus M11 and M12, 12 gold loan, 13 loan against deposit, 14 cash credit).
INSERT OR IGNORE INTO CUS_tCusMst (CusID, AccountName) VALUES ('C10', 'Asha Rao');
INSERT OR IGNORE INTO CUS_tCusDetl VALUES ('C10', '001', 'Asha Rao', 'Mrs', 'Ravi Rao', 'M1', '01/01/1980', 'N', 'A');
INSERT OR IGNORE INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDTYPE, ADDDETL, APPROVE) VALUES ('CUS', 'C10', '', 'P', '12 Main Road', 'Y');
INSERT OR IGNORE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, CusID, AccountName, DepAmt, DepDt, MatDt, AccType, ROI, Status) VALUES ('001', 'FD1', 'D10', 'C10', 'Asha Rao', '100000', '15/12/2025', '15/12/2027', 'FD', '7', 'A');
INSERT OR IGNORE INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('11', 'Demand loan'), ('12', 'Gold loan'), ('13', 'Loan against deposit'), ('14', 'Cash credit');
INSERT OR IGNORE INTO LON_tPrdParam VALUES ('11', 'LNDL', 'Y', '0', '12', '0', 'N', '0', '0', 'Y', 2), ('12', 'LNJL', 'N', '0', '6', '0', 'N', '0', '0', 'N', 2),
  ('13', 'LNLOD', 'N', '0', '0', '0', 'Y', '2', '90', 'N', 0), ('14', 'LNCC', 'Y', '0', '12', '0', 'N', '0', '0', 'N', 0);
INSERT OR IGNORE INTO LON_tMnuPrd VALUES ('M12', '11'), ('M11', '11');
INSERT OR IGNORE INTO LON_tPrdCharge VALUES ('11', '1', 1, 100), ('12', '1', 0.5, 50), ('14', '1', 1, 100);
INSERT OR IGNORE INTO LON_tIntSlab VALUES ('11', '2026-01-01', 0, 10000000, 0, 120, 11), ('12', '2026-01-01', 0, 10000000, 0, 120, 9), ('14', '2026-01-01', 0, 10000000, 0, 120, 12);
INSERT OR IGNORE INTO LON_tJLRate (PrdID, BusnsDt, JLMrktRate, IgnoreRate, Approved) VALUES ('12', '01/01/2026', '5000', '5', 'Y');
INSERT OR IGNORE INTO LON_tLODDepPrd VALUES ('13', 'FD1', 'Fixed deposit');
INSERT OR IGNORE INTO LON_tPrdIntParam SELECT p, '<NewDataSet><ITEMDET IntRepayType="EFI" IntRepayFreq="M" IntRateType="F" IRTAllowOverride="0" ICTAllowOverride="0" ICmpFAllowOverride="0" ICmpFTAllowOverride="0" ICFAllowOverride="0" ICFTAllowOverride="0" PDCTAllowOverride="0" IRFAllowOverride="0" IRFTAllowOverride="0" IRepTAllowOverride="0" ICapFAllowOverride="0" ICapFTAllowOverride="0" IAFAllowOverride="0" IAFTAllowOverride="0" IDFAllowOverride="0" IDFTAllowOverride="0" /></NewDataSet>'
  FROM (SELECT '11' AS p UNION SELECT '12' UNION SELECT '13' UNION SELECT '14');
-- Loan accounts (HL A1 and HL 1), a branch, a product, customers and a security for the security, collateral, guarantor, insurance and advance screens.
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID, CusID, MemLName, AlterAcctId, SanctionAmt, SanctionDt, AccStatus, FirstDisbDt, Tenure, ROI, EMI)
  VALUES ('001', 'HL', 'A1', 'C1', 'Asha Rao', 'F-A1', '900000', '2026-01-02', 'L', '2026-01-05', '120', '9.5', '12900');
INSERT OR IGNORE INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('HL', 'Housing loan');
INSERT OR IGNORE INTO CUS_tCusMst (CusID, AccountName) VALUES ('C1', 'Asha Rao'), ('C2', 'Ravi Iyer');
INSERT OR IGNORE INTO CUS_tCusEmpDetl (CusID, BrID, Occupation, YrsinService) VALUES ('C1', '001', 'Teacher', '9'), ('C2', '001', 'Clerk', '4');
INSERT OR IGNORE INTO LON_tSecMaster (SecCode, SecName, SecType, Margin) VALUES ('S1', 'Gold', 'AM', '25');
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID) VALUES ('001', 'HL', '1');
-- Rows of other modules for the repayment schedule screen (OM_AcctSchDetl): on branch 001 and product HL above, the product's
-- rate slab and interest parameters (EFI, monthly), loan account 500 opened 15/10/2026 for 120000 over 12 months, its rate and its balances.
INSERT OR IGNORE INTO LON_tPrdIntParam (PrdID, ParamXml) VALUES ('HL', '<NewDataSet><ITEMDET><IntRepayType>EFI</IntRepayType><IntRepayFreq>M</IntRepayFreq><IntRateType>FLT</IntRateType><IRTAllowOverride>True</IRTAllowOverride><ICTAllowOverride>False</ICTAllowOverride><ICmpFAllowOverride>False</ICmpFAllowOverride><ICmpFTAllowOverride>False</ICmpFTAllowOverride><ICFAllowOverride>False</ICFAllowOverride><ICFTAllowOverride>False</ICFTAllowOverride><PDCTAllowOverride>False</PDCTAllowOverride><IRFAllowOverride>False</IRFAllowOverride><IRFTAllowOverride>False</IRFTAllowOverride><IRepTAllowOverride>False</IRepTAllowOverride><ICapFAllowOverride>False</ICapFAllowOverride><ICapFTAllowOverride>False</ICapFTAllowOverride><IAFAllowOverride>False</IAFAllowOverride><IAFTAllowOverride>False</IAFTAllowOverride><IDFAllowOverride>False</IDFAllowOverride><IDFTAllowOverride>False</IDFTAllowOverride></ITEMDET></NewDataSet>');
INSERT INTO LON_tIntSlab (PrdID, EffDate, FromAmt, ToAmt, FromMonths, ToMonths, ROI) SELECT 'HL', '2026-01-01', 0, 10000000, 0, 400, 12
  WHERE NOT EXISTS (SELECT 1 FROM LON_tIntSlab WHERE PrdID = 'HL');
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID, MemLName, LnAmt, TenureMonths, TenureDays, OpeningDt, ExpiryDt, RepayStDt, IntVariance, IntVarRate, SplRateID, Approved)
  VALUES ('001', 'HL', '500', 'Asha', '120000', '12', '0', '15/10/2026', '15/10/2027', '15/11/2026', '', '0', '', 'Y');
INSERT INTO LON_tIntRateDetl (BrID, PrdID, AcctID, EffDate, GrossROI, NetROI) SELECT '001', 'HL', '500', '15/10/2026', 12, 12
  WHERE NOT EXISTS (SELECT 1 FROM LON_tIntRateDetl WHERE BrID = '001' AND PrdID = 'HL' AND AcctID = '500');
INSERT OR IGNORE INTO LON_tAcctBaln (BrID, PrdID, AcctID, TotOs, AdvColln, TotPrinDueFrm, EMIAmt, DmdStarted) VALUES ('001', 'HL', '500', '100000', '0', '0', '10662', 'Y');
INSERT OR IGNORE INTO LON_tSplRate (SplRateID, SplRateDesc, Rate) VALUES ('STAFF', 'Staff rate', -1);
