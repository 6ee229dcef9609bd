-- Schema of Statistics.mdb: one row an imported file. Make the file with: sqlite3 Statistics.mdb < Statistics.sql
CREATE TABLE FolderStat (
  ImportDate TEXT, ImportTime TEXT, BatchProfileName TEXT, BatchName TEXT,
  Importfolder TEXT, FileName TEXT, PageCount TEXT
);
