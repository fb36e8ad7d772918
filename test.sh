#!/bin/bash
# The test command. It installs what the tests need from Debian's packages when it is missing (Mono,
# libgdiplus, CUPS and cups-pdf), starts cupsd with a cups-pdf queue named PDF when there is none,
# then builds the tests and runs them under Mono with dotnet test.
set -euo pipefail
cd "$(dirname "$0")"
missing=()
for package in mono-complete libgdiplus cups printer-driver-cups-pdf; do
  dpkg-query -W -f='${Status}' "$package" 2>/dev/null | grep -q "ok installed" || missing+=("$package")
done
if [ ${#missing[@]} -gt 0 ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y "${missing[@]}"
fi
if ! lpstat -r 2>/dev/null | grep -q "is running"; then
  cupsd
  for _ in $(seq 30); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 1; done
fi
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -E -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd
dotnet test tests
