-- Branches (made by the administration module).
CREATE TABLE IF NOT EXISTS SAM_tBrMst (BrID TEXT PRIMARY KEY, BrName TEXT);
