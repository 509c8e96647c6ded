-- Branches (made by the general module).
CREATE TABLE IF NOT EXISTS GEN_tBranch (BrID TEXT PRIMARY KEY, BrName TEXT);
