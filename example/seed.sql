-- Issue 9: deposit accounts and a general ledger head for the receipt number screens.
INSERT OR IGNORE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, ReceiptNo) VALUES ('001', 'FD', 'A1', 'R100'), ('001', 'FD', 'A2', 'R200');
INSERT OR IGNORE INTO GL_tHeadMst (GLHeadID, GLHeadName) VALUES ('GL01', 'Deposits');
