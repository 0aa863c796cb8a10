-- The tables that IndustryMain reads, in each company's year-less database TS_<Company>_<Branch>_0000.
CREATE TABLE pub.tblFiles (FileName NVARCHAR(255) NOT NULL, FileVersion INT NOT NULL DEFAULT 0, FileContent VARBINARY(MAX) NULL);
CREATE TABLE pub.tblFiscalYears (FiscalYear NVARCHAR(4) NOT NULL, IsCurrent INT NOT NULL DEFAULT 0);
