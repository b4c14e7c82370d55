#!/usr/bin/env bash
# Starts the stand-in servers on this machine in the background, each unless its port already
# answers: the SQL Server stand-in (port 42396), an FTP server (stubs/ftpserver.sh: pyftpdlib
# at cs5.ini [csbu]'s port 2121 and login), an SMTP sink (aiosmtpd, port 8025, as in app.config) and
# the support web service stand-in (stubs/SupportService, port 42398; the program reaches it with
# http_proxy=http://127.0.0.1:42398).
# Usage: stubs/servers.sh DATADIR   (databases in DATADIR/sql, FTP home DATADIR/ftp, mail in DATADIR/mail.log,
#   support service data in DATADIR/support.xml, copied from stubs/SupportService/support.xml when missing,
#   its calls in DATADIR/support.log)
set -eu
export PYTHONUNBUFFERED=1
top="$(cd "$(dirname "$0")/.." && pwd)"
data="$(mkdir -p "$1" && cd "$1" && pwd)"
mkdir -p "$data/sql" "$data/ftp"
up() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
wait_up() { for _ in $(seq 100); do up "$1" && return 0; sleep 0.1; done; echo "port $1 did not open" >&2; return 1; }
if ! up 42396; then
  dotnet build "$top/stubs/SqlServer/SqlServerStandIn.vbproj" -nologo -v q >/dev/null
  nohup mono "$top/stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe" --port 42396 --data "$data/sql" \
    --schema "$top/src/Database/cs5.sql" --quiet >"$data/sql.log" 2>&1 &
fi
if ! up 2121; then
  nohup bash "$top/stubs/ftpserver.sh" "$data/ftp" >"$data/ftp.log" 2>&1 &
fi
if ! up 8025; then
  nohup /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:8025 >"$data/mail.log" 2>&1 &
fi
if ! up 42398; then
  dotnet build "$top/stubs/SupportService/SupportServiceStandIn.vbproj" -nologo -v q >/dev/null
  [ -e "$data/support.xml" ] || cp "$top/stubs/SupportService/support.xml" "$data/support.xml"
  nohup mono "$top/stubs/SupportService/bin/Debug/net48/SupportServiceStandIn.exe" --port 42398 \
    --data "$data/support.xml" --quiet >"$data/support-service.log" 2>&1 &
fi
wait_up 42396 && wait_up 2121 && wait_up 8025 && wait_up 42398
