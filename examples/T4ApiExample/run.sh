#!/usr/bin/env bash
# Starts the T4 stand-in server (stubs/T4Server) on 127.0.0.1 (HTTP 26701 for the server list, TCP 26702),
# runs the T4 API example against it under Mono, then stops the server.
# Usage: examples/T4ApiExample/run.sh [firm user password]   (without them the login dialog asks;
#        the stand-in's world, stubs/T4Server/T4World.xml, has DemoFirm demo Demo1234)
set -uo pipefail
HERE=$(cd "$(dirname "$0")" && pwd)
ROOT=$(cd "$HERE/../.." && pwd)
EXAMPLE=$HERE/bin/Debug/net48/T4ApiExample.exe
SERVER=$ROOT/stubs/T4Server/bin/Debug/net48/T4Server.exe
export MONO_IOMAP=all
[ -f "$ROOT/.ci/fonts.conf" ] && export FONTCONFIG_FILE=${FONTCONFIG_FILE:-$ROOT/.ci/fonts.conf}

for p in "$ROOT/stubs/T4Server/T4Server.vbproj:$SERVER" "$HERE/T4ApiExample.vbproj:$EXAMPLE"; do
  [ -f "${p#*:}" ] || dotnet build "${p%%:*}" -nologo -v:q -clp:NoSummary || exit 1
done

mono "$SERVER" "$ROOT/stubs/T4Server/T4World.xml" 26701 26702 >"$HERE/bin/Debug/net48/T4Server.log" 2>&1 &
SERVER_PID=$!
trap 'kill $SERVER_PID 2>/dev/null; wait $SERVER_PID 2>/dev/null' EXIT
for i in $(seq 1 100); do   # the server writes its URL once it listens
  grep -q "T4ServerURL=" "$HERE/bin/Debug/net48/T4Server.log" 2>/dev/null && break
  kill -0 $SERVER_PID 2>/dev/null || { echo "T4 stand-in server did not start:"; cat "$HERE/bin/Debug/net48/T4Server.log"; exit 1; }
  sleep 0.1
done

cd "$(dirname "$EXAMPLE")"
if [ -n "${DISPLAY:-}" ]; then
  mono "$EXAMPLE" "$@"
else
  xvfb-run -a -s "-screen 0 1024x768x24" mono "$EXAMPLE" "$@"
fi
rc=$?
echo "API trace and error files:"; ls -t "$PWD"/Trace/T4ApiExample/*.T4Trace*Log 2>/dev/null | head -2
exit $rc
