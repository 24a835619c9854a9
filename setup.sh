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
[ -e "$DB" ] || sqlite3 "$DB" < pdm/src/pdmDatabase.sql
HELP="$COMMON/PrintDocumentMonitor/Help"
mkdir -p "$HELP" && cp pdmConsole/Help/pdmHelp.html "$HELP/"
# The printer: CUPS with the cups-pdf queue (PDFs in $HOME/PDF) as the default.
pgrep -x cupsd >/dev/null || cupsd
for _ in $(seq 50); do lpstat -r >/dev/null 2>&1 && break; sleep 0.2; done
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd -E 2>/dev/null
lpadmin -d PDF
