-- Issue 6: a loan account for the suit, SARFAESI, provision, ERT, AMC, settlement and payout screens.
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID, AccountName, SancAmt, LnAmt, EMI, ROI, Tenure) VALUES ('001', 'P1', 'A1', 'Asha', '100000', '80000', '1000', '10', '72');
INSERT OR IGNORE INTO LON_tFAMAsset (BrID, AcctID, Assetname, Dateofpurchase, OCP) VALUES ('001', 'A1', 'Generator', '2024-03-01', '250000');
INSERT OR IGNORE INTO LON_tBranchMst (BrID, BrName) VALUES ('001', 'Main branch');
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID, AccountName) VALUES ('001', 'P1', 'A2', 'Ravi');
INSERT OR IGNORE INTO SAM_tPayOutType (PayOutType, PayOutTypeName, CrPrdID, AmtLdgr) VALUES ('T1', 'Own account', 'P1', 'C'), ('T2', 'Other bank', 'P1', 'D');
INSERT OR IGNORE INTO LON_tPrdMst (PrdID, PrdDesc, AODAppl) VALUES ('P1', 'Home loan', 'Y');
INSERT INTO LON_tLnAcctBaln (BrID, PrdID, AcctID, BalnType, BalnAmt) SELECT '001', 'P1', 'A1', 'INT', '4000'
  WHERE NOT EXISTS (SELECT 1 FROM LON_tLnAcctBaln WHERE BrID = '001' AND PrdID = 'P1' AND AcctID = 'A1');
-- Issue 7: rows of the bills module for the post-dated cheque screens: company C1's staff and their loan accounts.
INSERT OR IGNORE INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, CmpName, BrID, PRDID, AcctID, AcctName, StaffNo, InstAmt) VALUES
  ('C1', 'Acme', '001', 'HL', '77', 'Asha', 'S1', '4000'), ('C1', 'Acme', '001', 'HL', '78', 'Ravi', 'S2', '3000');
