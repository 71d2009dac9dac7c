#!/usr/bin/env bash
# Starts the program: builds it, starts MariaDB and the server stand-in when they are not running,
# then runs the screen the arguments name under Mono.
#   bash start.sh replicate [recovery]
set -eu
here=$(cd "$(dirname "$0")" && pwd)
cd "$here"
export MONO_IOMAP=all
# The bank's regional settings: dates day/month/year, "." before decimals.
export LANG=en_GB.UTF-8
dotnet build AppCore.sln -nologo -v q >/dev/null
bash db/up.sh appcore
if ! (exec 3<>/dev/tcp/127.0.0.1/8790) 2>/dev/null; then
  setsid mono stubs/AppServer/bin/Debug/net48/AppServer.exe </dev/null >>.data/appserver.log 2>&1 &
  for _ in $(seq 60); do (exec 3<>/dev/tcp/127.0.0.1/8790) 2>/dev/null && break; sleep 0.5; done
fi
exec mono src/bin/Debug/net48/AppCore.exe "$@"
