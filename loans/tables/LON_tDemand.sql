-- Demands raised on loan accounts: the amount due on a date (ISO), what was paid of it, the kind of operation (OptnTypeID).
CREATE TABLE IF NOT EXISTS LON_tDemand (BrID TEXT, PrdID TEXT, AcctID TEXT, DemandDt TEXT, DemandAmt REAL, PaidAmt REAL, OptnTypeID TEXT, Purpose TEXT);
