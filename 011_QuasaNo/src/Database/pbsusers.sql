-- pbsusers.mdb (also v12users.mdb, polusers.mdb): the sign-in Users table 013 reads through OleDb.
CREATE TABLE Users (
  UID INTEGER PRIMARY KEY AUTOINCREMENT,
  Username TEXT(50) COLLATE NOCASE,
  CustomerName TEXT(255) COLLATE NOCASE,
  Name TEXT(255) COLLATE NOCASE,
  Password TEXT(50) COLLATE NOCASE,
  DataPath TEXT(255) COLLATE NOCASE,
  InternalServerIP TEXT(50) COLLATE NOCASE,
  ExternalServerIP TEXT(50) COLLATE NOCASE,
  StandbyInternalServerIP TEXT(50) COLLATE NOCASE,
  StandbyExternalServerIP TEXT(50) COLLATE NOCASE,
  SSL YESNO DEFAULT 0,
  Beta YESNO DEFAULT 0,
  Dev YESNO DEFAULT 0,
  PDABeta YESNO DEFAULT 0
);
CREATE UNIQUE INDEX "Users.UID" ON Users (UID);
CREATE INDEX "Users.Username" ON Users (Username);
