#!/bin/sh
# Starts the CUPS scheduler when it is not running and makes a cups-pdf queue the default printer,
# so that the cover sheet (004) prints into PDF files (cups-pdf writes them to ~/PDF of the job's
# user; see Out in /etc/cups/cups-pdf.conf). Needs root and Debian cups + printer-driver-cups-pdf.
# Safe to run again: an existing queue is kept. The queue name can be set with CUPS_QUEUE.
QUEUE=${CUPS_QUEUE:-PDF}
if ! lpstat -r 2>/dev/null | grep -q "is running"; then
    mkdir -p /run/cups
    cupsd || exit 1
    for i in 1 2 3 4 5 6 7 8 9 10 11 12 13 14 15 16 17 18 19 20; do
        lpstat -r 2>/dev/null | grep -q "is running" && break
        sleep 0.5
    done
fi
lpstat -p "$QUEUE" >/dev/null 2>&1 ||
    lpadmin -p "$QUEUE" -E -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd 2>/dev/null ||
    lpadmin -p "$QUEUE" -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd || exit 1
lpadmin -d "$QUEUE"
