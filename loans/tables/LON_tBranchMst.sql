-- The branches (made by the branch module).
CREATE TABLE IF NOT EXISTS LON_tBranchMst (BrID TEXT PRIMARY KEY, BrName TEXT);
