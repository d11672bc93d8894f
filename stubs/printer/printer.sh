#!/usr/bin/env bash
# Printer stand-in for PRINT= (this machine has no printer): installs CUPS, starts cupsd (as
# root, without systemd) and adds the queue TiffPrinter, which writes each job as PostScript to
# /var/tmp/TiffPrinter.ps (generic PostScript PPD on a file:// device; a raw queue writes
# nothing). Usage: stubs/printer/printer.sh, then PRINT=file.tif;pages;TiffPrinter;0;0
set -euo pipefail
queue=TiffPrinter
output=/var/tmp/TiffPrinter.ps

if ! command -v cupsd >/dev/null || ! command -v gs >/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq cups ghostscript >/dev/null
fi
conf=/etc/cups/cups-files.conf
grep -q '^FileDevice Yes' "$conf" || echo 'FileDevice Yes' >> "$conf"
if ! lpstat -r 2>/dev/null | grep -q "is running"; then
  setsid cupsd -f >/dev/null 2>&1 < /dev/null &
  for _ in $(seq 50); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 0.2; done
fi
touch "$output"
chmod 666 "$output"
lpadmin -p "$queue" -E -v "file://$output" -m drv:///sample.drv/generic.ppd
echo "printer $queue writes to $output"
