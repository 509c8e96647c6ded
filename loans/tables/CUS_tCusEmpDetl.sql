-- A customer's branch and work (made by the customer module).
CREATE TABLE IF NOT EXISTS CUS_tCusEmpDetl (CusID TEXT PRIMARY KEY, BrID TEXT, Occupation TEXT, YrsinService TEXT);
