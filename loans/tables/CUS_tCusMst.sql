-- Customers (made by the customer module). Status "A" is active.
CREATE TABLE IF NOT EXISTS CUS_tCusMst (CusID TEXT PRIMARY KEY, AccountName TEXT, BrID TEXT, MemLName TEXT, SurType TEXT, MemFatHusLName TEXT, MemId TEXT, DOB TEXT,
  WhetherRepatriate TEXT, Status TEXT);
