-- The reports that OM_Reports.Report prints: the query of each report code, reading its parameters as @Name.
CREATE TABLE IF NOT EXISTS LON_tReport (RptCode TEXT PRIMARY KEY, RptSql TEXT NOT NULL);
