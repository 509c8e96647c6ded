-- Issue 9: deposit accounts and a general ledger head for the receipt number screens.
INSERT OR IGNORE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, ReceiptNo) VALUES ('001', 'FD', 'A1', 'R100'), ('001', 'FD', 'A2', 'R200');
INSERT OR IGNORE INTO GL_tHeadMst (GLHeadID, GLHeadName) VALUES ('GL01', 'Deposits');
-- Issue 9: loan accounts' records, products, branches and risk rates for the risk, in-principle and loan application screens.
INSERT OR IGNORE INTO LON_tAcctMIS (AcctID, occup, SANC_IIR, incomeapp, Purpose, SANC_LCR) VALUES ('A1', 'Farmer', '35', '40000', 'House', '70'), ('HL', 'Farmer', '35', '40000', 'House', '70');
INSERT OR IGNORE INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('HL', 'Housing loan');
INSERT OR IGNORE INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main branch');
INSERT OR IGNORE INTO LON_tRiskRate (PrdID, MinScore, MaxScore, RiskRate) VALUES ('HL', 0, 10, 'Low'), ('HL', 10.5, 25, 'High');
INSERT OR IGNORE INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDTYPE, ADDDETL) VALUES ('CUS', 'C1', '', 'HOME', '5 Lake Rd'), ('CUS', 'C2', '', 'HOME', '7 Bay Rd');
-- Issue 7: rows of the bills module for the post-dated cheque screens: company C1's staff and their loan accounts.
INSERT OR IGNORE INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, CmpName, BrID, PRDID, AcctID, AcctName, StaffNo, InstAmt) VALUES
  ('C1', 'Acme', '001', 'HL', '77', 'Asha', 'S1', '4000'), ('C1', 'Acme', '001', 'HL', '78', 'Ravi', 'S2', '3000');
INSERT OR IGNORE INTO LON_tMnuPrd (MnuID, PrdID) VALUES ('M01', 'LC'), ('M02', 'LC');
INSERT OR IGNORE INTO CUS_tCusMst (CusID, BrID, MemLName) VALUES ('C1', '001', 'Asha Traders');
INSERT OR IGNORE INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('LC', 'Letter of credit');
