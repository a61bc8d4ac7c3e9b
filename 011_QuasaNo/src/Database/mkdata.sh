#!/bin/sh
# Makes a data folder DIR with every .mdb (SQLite file) the jobs open, from the DDL files here.
# Usage: mkdata.sh DIR   (files there of the same names are replaced; the templates go in DIR, DIR/Database and DIR/12, the Access 12 folder)
set -e
here=$(cd "$(dirname "$0")" && pwd)
dir=${1:?usage: mkdata.sh DIR}
mkdir -p "$dir/Database" "$dir/12" "$dir/reports"
mk() { rm -f "$2"; { echo "PRAGMA synchronous = OFF;"; cat "$here/$1"; } | sqlite3 "$2"; }
mk pbz.sql "$dir/pbz.mdb"
mk pbsref.sql "$dir/pbsref.mdb"
mk myrpt.sql "$dir/myrpt.mdb"
mk pbsusers.sql "$dir/pbsusers.mdb"
mk peachrpt.sql "$dir/reports/peachrpt.mdb"
rm -f "$dir/pbs40.mdb"; sqlite3 "$dir/pbs40.mdb" "PRAGMA user_version = 0; VACUUM;"
cp "$dir/pbz.mdb" "$dir/pbs.mdb"
for d in "$dir" "$dir/Database" "$dir/12"; do
  [ "$d" = "$dir" ] || cp "$dir/pbz.mdb" "$dir/pbs40.mdb" "$d/"
  cp "$dir/pbsref.mdb" "$d/pbzref.mdb"; cp "$dir/myrpt.mdb" "$d/myrptz.mdb"
done
# pbo.mdb holds the transaction tables only, as RefreshDB builds it.
cp "$dir/pbz.mdb" "$dir/pbo.mdb"
sqlite3 "$dir/pbo.mdb" "SELECT 'DROP TABLE [' || name || '];' FROM sqlite_master WHERE type='table' AND name NOT IN ('Stktrans','Pbstrans','sqlite_sequence')" |
  { echo "PRAGMA synchronous = OFF;"; cat; echo "VACUUM;"; } | sqlite3 "$dir/pbo.mdb"
# The store's registration for the mobile API (lines UID|data folder), which the mobile sign-in reads.
mkdir -p "$dir/PeachAPI"; echo "1|$(cd "$dir" && pwd)" > "$dir/PeachAPI/PeachAPIConn.txt"
