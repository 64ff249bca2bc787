#!/bin/bash
# Stand-in for the user's printer: Debian's CUPS with the cups-pdf virtual printer. Installs them if
# needed, starts cupsd and sets up the queue "PDF" as the default printer, so a printed report lands
# as a PDF file in cups-pdf's output folder (${HOME}/PDF of the printing user, e.g. /root/PDF).
set -euo pipefail
if ! command -v cupsd >/dev/null || [ ! -x /usr/lib/cups/backend/cups-pdf ]; then
    export DEBIAN_FRONTEND=noninteractive
    apt-get update -qq
    apt-get install -y -qq cups printer-driver-cups-pdf >/dev/null
fi
running() { lpstat -r 2>/dev/null | grep -qx "scheduler is running"; }
running || cupsd
for i in $(seq 50); do running && break; sleep 0.2; done
lpstat -v PDF >/dev/null 2>&1 || lpadmin -p PDF -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -d PDF
