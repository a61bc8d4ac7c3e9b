-- Database schema (SQLite DDL in Jet type names) worked out from the code's own use; see mkdata.sh.
CREATE TABLE Store (
  UID INTEGER PRIMARY KEY AUTOINCREMENT,
  [desc] TEXT(255) COLLATE NOCASE,
  ReportText MEMO COLLATE NOCASE
);
CREATE UNIQUE INDEX "Store.UID" ON Store (UID);

