-- Issue 6: a loan account for the suit, SARFAESI, provision, ERT, AMC, settlement and payout screens.
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID, SancAmt, LnAmt, EMI, ROI, Tenure) VALUES ('001', 'P1', 'A1', '100000', '80000', '1000', '10', '72');
INSERT OR IGNORE INTO LON_tFAMAsset (BrID, AcctID, Assetname, Dateofpurchase, OCP) VALUES ('001', 'A1', 'Generator', '2024-03-01', '250000');
-- Issue 7: rows of the bills module for the post-dated cheque screens: company C1's staff and their loan accounts.
INSERT OR IGNORE INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, CmpName, BrID, PRDID, AcctID, AcctName, StaffNo, InstAmt) VALUES
  ('C1', 'Acme', '001', 'HL', '77', 'Asha', 'S1', '4000'), ('C1', 'Acme', '001', 'HL', '78', 'Ravi', 'S2', '3000');
