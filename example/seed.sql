-- Issue 6: a loan account for the suit, SARFAESI, provision, ERT, AMC, settlement and payout screens.
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID, SancAmt, LnAmt, EMI, ROI, Tenure) VALUES ('001', 'P1', 'A1', '100000', '80000', '1000', '10', '72');
INSERT OR IGNORE INTO LON_tFAMAsset (BrID, AcctID, Assetname, Dateofpurchase, OCP) VALUES ('001', 'A1', 'Generator', '2024-03-01', '250000');
