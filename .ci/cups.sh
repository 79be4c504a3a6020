#!/usr/bin/env bash
# CUPS with a PDF printer for the engine's print jobs (tests/CaldaZa.Tests/PdfImageJobsTests.vb):
# starts cupsd when it is not running, adds the cups-pdf queue "PDF" (the default printer) when it
# is missing, and has cups-pdf write every job to its own file (Label 2: "...-job_N.pdf", so no job
# overwrites another) in $CUPS_PDF_OUT (default /var/spool/cups-pdf/out).
# Needs root and the Debian packages cups and printer-driver-cups-pdf. Installs nothing; run it again
# at will. Stop: kill $(cat /run/cups/cupsd.pid) or `pkill -x cupsd` by hand.
set -euo pipefail
OUT=${CUPS_PDF_OUT:-/var/spool/cups-pdf/out}
mkdir -p "$OUT" /run/cups
chmod 1777 "$OUT"

conf=/etc/cups/cups-pdf.conf
if ! grep -qx "Out $OUT" "$conf" 2>/dev/null || ! grep -qx "Label 2" "$conf"; then
  sed -i -e '/^Out /d' -e '/^AnonDirName /d' -e '/^Label /d' "$conf" 2>/dev/null || true
  printf 'Out %s\nAnonDirName %s\nLabel 2\n' "$OUT" "$OUT" >> "$conf"
fi

if ! lpstat -r 2>/dev/null | grep -q "is running"; then
  /usr/sbin/cupsd
  for _ in $(seq 1 50); do
    lpstat -r 2>/dev/null | grep -q "is running" && break
    sleep 0.2
  done
fi

if ! lpstat -p PDF >/dev/null 2>&1; then
  ppd=$(ls /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd /usr/share/ppd/cups-pdf/*.ppd 2>/dev/null | head -1)
  lpadmin -p PDF -E -v cups-pdf:/ -P "$ppd"
fi
cupsenable PDF 2>/dev/null || true
cupsaccept PDF 2>/dev/null || true
lpadmin -d PDF
lpstat -p PDF
