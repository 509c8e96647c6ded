-- NACH mandates of loan accounts (made by the mandate registration module): Uniqueid is the mandate's reference.
CREATE TABLE IF NOT EXISTS Lon_tNachmandate (Uniqueid TEXT PRIMARY KEY, BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL);
