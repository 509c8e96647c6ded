-- Securities (made by the security master screen): their type and margin.
CREATE TABLE IF NOT EXISTS LON_tSecMst (SecCode TEXT PRIMARY KEY, SecName TEXT, SecType TEXT, Margin TEXT);
