-- WHStock, the trading partner's warehouse stock by SKU, in a server's pbsref.mdb (a store's has none), read by the
-- reference price search and order-file status (SQLite DDL in Jet type names). Added with
-- sqlite3 DIR/pbsref.mdb < 011_QuasaNo/src/Database/whstock.sql
CREATE TABLE WHStock (
  UID INTEGER PRIMARY KEY AUTOINCREMENT,
  BRI DOUBLE DEFAULT 0,
  MEL DOUBLE DEFAULT 0,
  PER DOUBLE DEFAULT 0,
  SKU TEXT(255) COLLATE NOCASE,
  Total DOUBLE DEFAULT 0
);
CREATE UNIQUE INDEX "WHStock.UID" ON WHStock (UID);
CREATE INDEX "WHStock.SKU" ON WHStock (SKU);
