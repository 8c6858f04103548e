#!/usr/bin/env bash
# Starts the OPC XML-DA server stand-in (see Program.cs) in the background, from the repository root:
#   bash stubs/XmlDaServer/start.sh [PORT]   builds it if needed and starts it on 127.0.0.1:PORT (8090); it stops
#                                            by itself when the shell that ran this script ends
#   bash stubs/XmlDaServer/start.sh stop     stops it
# Its pid is kept in stubs/XmlDaServer/bin/server.pid, its output in stubs/XmlDaServer/bin/server.log.
set -u
cd "$(dirname "$0")/../.."
dir=stubs/XmlDaServer
pidfile=$dir/bin/server.pid
if [ -f "$pidfile" ]; then
  pid=$(cat "$pidfile")
  case "$(ps -o args= -p "$pid" 2>/dev/null)" in *XmlDaServer.exe*) kill "$pid" ;; esac
  rm -f "$pidfile"
fi
[ "${1:-}" = stop ] && exit 0

port=${1:-8090}
dotnet build $dir/XmlDaServer.csproj -nologo -v q >/dev/null || { echo "XmlDaServer: build failed" >&2; exit 1; }
MONO_IOMAP=all nohup mono $dir/bin/Debug/net48/XmlDaServer.exe --port "$port" --parent $PPID >$dir/bin/server.log 2>&1 &
echo $! >"$pidfile"
for _ in $(seq 50); do
  (exec 3<>/dev/tcp/127.0.0.1/"$port") 2>/dev/null && exit 0
  sleep 0.2
done
echo "XmlDaServer: not listening on 127.0.0.1:$port (see $dir/bin/server.log)" >&2
exit 1
