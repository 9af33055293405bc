#!/usr/bin/env bash
# Prepares this machine to build and run AutoPrintPro: Mono, Xvfb, xdotool, CUPS with the cups-pdf
# backend, and a default queue AutoPrintPDF whose jobs land as PDFs in $HOME/PDF. Safe to run twice.
set -e
need=""
for p in mono-complete libgdiplus xvfb xauth xdotool cups cups-ipp-utils printer-driver-cups-pdf poppler-utils; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
# Each job's PDF is named "job_<id>-<title>.pdf", so no job overwrites another's; CUPS keeps each job's
# document in /var/spool/cups (d<id>-001), so what was printed can be read back.
grep -q "^Label 1" /etc/cups/cups-pdf.conf || echo "Label 1" >> /etc/cups/cups-pdf.conf
if ! grep -q "^PreserveJobFiles Yes" /etc/cups/cupsd.conf; then
  echo "PreserveJobFiles Yes" >> /etc/cups/cupsd.conf
  pkill -x cupsd || true
  while pgrep -r R,S,D -x cupsd >/dev/null; do sleep 0.2; done
fi
# A killed cupsd stays a zombie until it is reaped, so only a live one counts as running.
if ! pgrep -r R,S,D -x cupsd >/dev/null; then
  cupsd
fi
for i in $(seq 1 100); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 0.2; done
if ! lpstat -p AutoPrintPDF >/dev/null 2>&1; then
  lpadmin -p AutoPrintPDF -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_noopt.ppd -E 2>/dev/null \
    || lpadmin -p AutoPrintPDF -v cups-pdf:/ -E
fi
cupsenable AutoPrintPDF; cupsaccept AutoPrintPDF
lpadmin -d AutoPrintPDF
# pdftocairo keeps the text of a job readable (pdftotext) in the PDF that cups-pdf writes.
lpadmin -p AutoPrintPDF -o pdftops-renderer-default=pdftocairo
lpoptions -d AutoPrintPDF >/dev/null
