#!/usr/bin/env bash
# What an installer leaves on the machine before the programs first run (as root):
# the "registry" files that the programs write, so that they find them in place, and the empty
# server database.
set -euo pipefail
cd "$(dirname "$0")"
COMMON=/usr/share
REG="$COMMON/Software/PrintDocumentMonitor"
mkdir -p "$REG/Client" "$COMMON/PrintDocumentMonitor/Client"
for f in "$REG/Client.sreg" "$REG/Client/${SUDO_USER:-$(whoami)}.sreg" "$REG/Server.sreg"; do
  [ -e "$f" ] || touch "$f"
done
DB="$COMMON/PrintDocumentMonitor/pdmDatabase.pdm"
[ -e "$DB" ] || sqlite3 "$DB" < 007_pdm/src/pdmDatabase.sql
