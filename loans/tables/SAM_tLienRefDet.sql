-- Liens marked on deposits for loans: the loan (BrID, PrdID, AcctID) and the deposit (DepBrID, DepPrdID, DepAcctID); Status "A" while it holds.
CREATE TABLE IF NOT EXISTS SAM_tLienRefDet (BrID TEXT, PrdID TEXT, AcctID TEXT, DepBrID TEXT, DepPrdID TEXT, DepAcctID TEXT, EligibleAmt TEXT, Status TEXT);
