#!/usr/bin/env bash
# Runs the local FTP server that cs5.ini [csbu] points at: Debian's python3-pyftpdlib on
# 127.0.0.1:ftpPort (2121), writable, for ftpUserName/ftpPwd, serving the home folder given.
# Usage: stubs/ftpserver.sh HOME [cs5.ini]   (stays in the foreground; start it with & to go on)
set -euo pipefail
top="$(cd "$(dirname "$0")/.." && pwd)"
home="${1:?usage: $0 HOME [cs5.ini]}"
ini="${2:-$top/src/cs5.ini}"
csbu() { tr -d '\r' <"$ini" | sed -n '/^\[csbu\]/,/^\[/p' | sed -n "s/^$1=//p" | head -n 1; }
port="$(csbu ftpPort)"
mkdir -p "$home"
exec "${PYTHON:-/usr/bin/python3}" -m pyftpdlib -i 127.0.0.1 -p "${port:-2121}" -w \
    -u "$(csbu ftpUserName)" -P "$(csbu ftpPwd)" -d "$home"
