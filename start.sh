#!/usr/bin/env bash
# Builds SyneTec and starts it under Xvfb with its stand-ins (see README.md).
set -euo pipefail
top="$(cd "$(dirname "$0")" && pwd)"
dotnet build "$top/src/SyneTec.vbproj" -nologo -v q
out="$top/src/bin/Debug/net48"
# The SQL Server, FTP server, SMTP sink and support web service stand-ins; their data stays in run/.
bash "$top/stubs/servers.sh" "$top/run"
# cs5.ini sits beside the program: the SQL Server machine is this machine, the backup path a
# folder of run/.
sed -i -e "s|^SQLServerMachine=.*|SQLServerMachine=$(hostname)\r|" \
  -e "s|^BackupPath=.*|BackupPath=$top/run/DocRoot/Backups/\r|" "$out/cs5.ini"
# The clinic program's data folder, whose logs the toolbox archives (C:\ProgramData\JalneDex 5).
mkdir -p "$out/C:/ProgramData/JalneDex 5"
# The program's folder stands for the Windows folder (cs5.ini, the Task Scheduler's tasks in
# system32/Tasks); cmd.exe, schtasks and the Task Scheduler console stand-ins are on the PATH.
export MONO_IOMAP=all WINDIR="$out" windir="$out" LD_LIBRARY_PATH="$out${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export PATH="$top/stubs/windows/system32:$PATH"
# The support web service's host is reached through the HTTP proxy, the support service stand-in.
export http_proxy=http://127.0.0.1:42398
cd "$out"
exec xvfb-run -a -s "-screen 0 1280x1024x24" mono SyneTec.exe "$@"
