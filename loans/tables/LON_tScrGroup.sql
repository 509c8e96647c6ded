-- The loan group each screen routes on (OM_AcctCreation, OM_LetterOfCredit).
CREATE TABLE IF NOT EXISTS LON_tScrGroup (ScrID TEXT PRIMARY KEY, GroupID TEXT NOT NULL);
