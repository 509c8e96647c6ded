-- Securities (OM_SecMaster): a low-level security sits under a top-level one (TopLevel); its type (SecType) and margin are read by the collateral screen.
CREATE TABLE IF NOT EXISTS LON_tSecMaster (SecCode TEXT PRIMARY KEY, SecName TEXT, TopLevel TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT,
  SecType TEXT, Margin TEXT);
