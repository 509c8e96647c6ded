-- The product each menu opens (OM_AcctCreation, OM_LetterOfCredit).
CREATE TABLE IF NOT EXISTS LON_tMnuPrd (MnuID TEXT PRIMARY KEY, PrdID TEXT NOT NULL);
