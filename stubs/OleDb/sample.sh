#!/usr/bin/env bash
# Makes 001's sample Access database (stands in for an Access .mdb of the card system): a SQLite file, as the OleDb
# stand-in reads it, with the tables of Database/Card3500.sql and the rows of Sample.sql. Usage: sample.sh FILE
set -euo pipefail
FILE=$(realpath -m "$1")
cd "$(dirname "$0")"
rm -f "$FILE"
grep -vi '^\s*GO\s*$' ../../Database/Card3500.sql | cat - Sample.sql | sqlite3 "$FILE"
