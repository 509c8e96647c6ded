-- Issue 6: a loan account for the suit, SARFAESI, provision, ERT, AMC, settlement and payout screens.
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID) VALUES ('001', 'P1', 'A1');
