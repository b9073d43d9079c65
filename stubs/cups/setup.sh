#!/bin/sh
# Stand-in for the printer: starts the CUPS scheduler (as root, no systemd needed) and adds the
# cups-pdf queue "PDF" as the default printer. What is printed to it lands as a PDF file in the
# printing user's ~/PDF (Out in /etc/cups/cups-pdf.conf; for root: /root/PDF).
set -e
if ! lpstat -r | grep -q "is running"; then
    /usr/sbin/cupsd
fi
n=0
until lpstat -r | grep -q "is running"; do
    n=$((n + 1))
    [ "$n" -le 30 ] || { echo "cupsd did not start" >&2; exit 1; }
    sleep 1
done
lpadmin -p PDF -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd -E
lpadmin -d PDF
lpstat -d
