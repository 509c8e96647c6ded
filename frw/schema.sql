-- The framework's own store: which menus need approval, the unauthorised queue, drafts and sequences.
CREATE TABLE IF NOT EXISTS FRW_tMenu (MnuID TEXT PRIMARY KEY, AuthReq TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS FRW_tUnAuth (PkID INTEGER PRIMARY KEY AUTOINCREMENT, MnuID TEXT, ScrMVal TEXT, BrID TEXT,
  DispFlds TEXT, ScrXml TEXT, CrtdBy TEXT, CrtdDt TEXT, Status TEXT NOT NULL DEFAULT 'P', ApprBy TEXT, ApprDt TEXT);
CREATE TABLE IF NOT EXISTS FRW_tDraft (PkID INTEGER PRIMARY KEY AUTOINCREMENT, MnuID TEXT, ScrMVal TEXT, BrID TEXT,
  DispFlds TEXT, ScrXml TEXT, CrtdBy TEXT, CrtdDt TEXT);
CREATE TABLE IF NOT EXISTS FRW_tSequence (Purpose TEXT COLLATE NOCASE, BrID TEXT, LastValue INTEGER NOT NULL, PRIMARY KEY (Purpose, BrID));
-- Menus: M01 needs a checker's approval, M02 writes at once. A menu not listed needs approval.
INSERT OR IGNORE INTO FRW_tMenu VALUES ('M01', 'Y'), ('M02', 'N');
-- Sequence starts: the sector code.
INSERT OR IGNORE INTO FRW_tSequence VALUES ('SECT', '', 0);
