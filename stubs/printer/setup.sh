#!/bin/bash
# STAND-IN printer: sets up a CUPS queue that records every job as a PDF file instead of printing
# it (Debian's cups + printer-driver-cups-pdf). Mono's System.Drawing.Printing prints through CUPS,
# so the libraries' print calls land here: each job becomes <job title>.pdf (or job_<n>-<title>.pdf)
# in $TORSALIO_PRINTER_OUT (default /tmp/torsalio-printer).
# Needs root and the apt packages: cups printer-driver-cups-pdf.
# Usage: bash stubs/printer/setup.sh   (starts cupsd when it is not running; safe to run again)
set -euo pipefail

QUEUE=${TORSALIO_PRINTER_QUEUE:-TorsaLioPDF}
OUT=${TORSALIO_PRINTER_OUT:-/tmp/torsalio-printer}
PPD=/usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd

if ! command -v cupsd >/dev/null || [ ! -x /usr/lib/cups/backend/cups-pdf ]; then
    echo "setup.sh: install the apt packages cups and printer-driver-cups-pdf first" >&2
    exit 1
fi

mkdir -p "$OUT"
chmod 1777 "$OUT"
# cups-pdf writes every job (named or anonymous) into the one recording folder.
sed -i -E "s|^#?[[:space:]]*Out[[:space:]].*|Out $OUT|; s|^#?[[:space:]]*AnonDirName[[:space:]].*|AnonDirName $OUT|" /etc/cups/cups-pdf.conf
grep -q "^Out $OUT" /etc/cups/cups-pdf.conf || echo "Out $OUT" >> /etc/cups/cups-pdf.conf
grep -q "^AnonDirName $OUT" /etc/cups/cups-pdf.conf || echo "AnonDirName $OUT" >> /etc/cups/cups-pdf.conf

if ! lpstat -r 2>/dev/null | grep -q "is running"; then
    mkdir -p /run/cups
    cupsd
    for _ in $(seq 1 50); do
        lpstat -r 2>/dev/null | grep -q "is running" && break
        sleep 0.2
    done
fi
lpstat -r | grep -q "is running"

lpadmin -p "$QUEUE" -E -v cups-pdf:/ -P "$PPD" -D "TorsaLio stand-in printer (records jobs as PDF in $OUT)"
lpadmin -d "$QUEUE"
cupsenable "$QUEUE"
cupsaccept "$QUEUE"
lpstat -p "$QUEUE" -d
