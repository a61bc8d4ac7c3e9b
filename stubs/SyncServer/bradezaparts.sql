-- bradezaparts.mdb, the sync server's parts file in its server folder: the tables and columns 001's import-groups
-- and import-suppliers jobs read through GetCDS (SQLite DDL in Jet type names). Made with
-- sqlite3 SERVERFOLDER/bradezaparts.mdb < stubs/SyncServer/bradezaparts.sql
CREATE TABLE Product (
  ReportGroup TEXT(255) COLLATE NOCASE,
  ReportGroupName TEXT(255) COLLATE NOCASE,
  ProductGroup TEXT(255) COLLATE NOCASE,
  ProductGroupName TEXT(255) COLLATE NOCASE
);

-- Every column is copied into the store's CustPrce price matrix (Code as SubGroup, Matrix as Disc).
CREATE TABLE Subgroup (
  Code TEXT(255) COLLATE NOCASE,
  SubGrpName TEXT(255) COLLATE NOCASE,
  Matrix TEXT(255) COLLATE NOCASE
);

CREATE TABLE Supplier (
  SuppCode TEXT(255) COLLATE NOCASE,
  [Name] TEXT(255) COLLATE NOCASE,
  ShortCode TEXT(255) COLLATE NOCASE
);
