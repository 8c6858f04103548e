#!/usr/bin/env bash
# Starts the SQL Server stand-in (Program.cs says what it stands in for) in the background, after building it,
# from the repository root: the working directory it shares with the programs and tests. Its pid goes to
# stubs/SqlServer/bin/sqlserver.pid, its output to stubs/SqlServer/bin/sqlserver.log. It runs until
# `bash stubs/SqlServer/start.sh stop`, or until the shell that called this script ends.
# Extra arguments go to the stand-in (for instance --trace to log every statement).
set -u
cd "$(dirname "$0")/../.."
dir=stubs/SqlServer/bin
pidfile=$dir/sqlserver.pid
running() { [ -f $pidfile ] && grep -q SqlServer.exe "/proc/$(cat $pidfile)/cmdline" 2>/dev/null; }
if [ "${1:-}" = stop ]; then
  if running; then
    pid=$(cat $pidfile)
    kill $pid
    for i in $(seq 1 50); do running || break; sleep 0.1; done
  fi
  rm -f $pidfile
  exit 0
fi
running && exit 0
dotnet build stubs/SqlServer/SqlServer.csproj -nologo -v q >/dev/null || { echo "SQL Server stand-in: build failed" >&2; exit 1; }
MONO_IOMAP=all nohup mono $dir/Debug/net48/SqlServer.exe --parent $PPID "$@" > $dir/sqlserver.log 2>&1 &
echo $! > $pidfile
for i in $(seq 1 100); do
  grep -q listening $dir/sqlserver.log 2>/dev/null && exit 0
  kill -0 $! 2>/dev/null || break
  sleep 0.1
done
echo "SQL Server stand-in did not start:" >&2
cat $dir/sqlserver.log >&2
exit 1
