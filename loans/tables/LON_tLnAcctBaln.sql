-- The balances of a loan account by type (principal, interest, charges...), kept by the loan accounting module.
CREATE TABLE IF NOT EXISTS LON_tLnAcctBaln (BrID TEXT, PrdID TEXT, AcctID TEXT, BalnType TEXT, BalnAmt TEXT);
