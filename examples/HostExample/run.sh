#!/usr/bin/env bash
# Runs the host example for one connector under Mono, with the stand-in that connector needs:
#   t4       starts the T4 stand-in server (stubs/T4Server) on 127.0.0.1: HTTP 26701, TCP 26702
#   elnorio  starts the ElnoRio stand-in server (stubs/ElnoRioServer): control 26601, trading 26605, feed 26602
#   oec      none: the broker of the OEC.API stand-in runs inside the example
#   ssl      none: the example starts its TLS peer, with a self-signed certificate for localhost made here
#   tm       none: the example starts its HTTP and SMTP peers
# then stops the stand-in. Callbacks are written to bin/Debug/net48/api/callbacks.txt (BWINTEROP_LOG),
# the connectors' logs and traders.txt to bin/Debug/net48/api/.
# Usage: examples/HostExample/run.sh t4|oec|elnorio|ssl|tm [key=value ...]   (keys: App.config)
set -uo pipefail
HERE=$(cd "$(dirname "$0")" && pwd)
ROOT=$(cd "$HERE/../.." && pwd)
OUT=$HERE/bin/Debug/net48
CONNECTOR=${1:?usage: run.sh t4|oec|elnorio|ssl|tm [key=value ...]}
export MONO_IOMAP=all
build() { dotnet build "$1" -nologo -v:q -clp:NoSummary || exit 1; }

SERVER=
case $CONNECTOR in
  t4)      SERVER=$ROOT/stubs/T4Server/bin/Debug/net48/T4Server.exe
           ARGS=("$ROOT/stubs/T4Server/T4World.xml" 26701 26702); READY="T4ServerURL="
           [ -f "$SERVER" ] || build "$ROOT/stubs/T4Server/T4Server.vbproj" ;;
  elnorio) SERVER=$ROOT/stubs/ElnoRioServer/bin/Debug/net48/ElnoRioServer.exe
           ARGS=("$ROOT/stubs/ElnoRioServer/world.txt" 26601 26605 26602); READY="ctrl.host="
           [ -f "$SERVER" ] || build "$ROOT/stubs/ElnoRioServer/ElnoRioServer.csproj" ;;
esac
[ -f "$OUT/HostExample.exe" ] || build "$HERE/HostExample.csproj"
mkdir -p "$OUT/api"
export BWINTEROP_LOG=$OUT/api/callbacks.txt
rm -f "$BWINTEROP_LOG"

if [ "$CONNECTOR" = ssl ]; then   # password: the setting ssl.password
  KEY=$(mktemp -d)
  openssl req -x509 -newkey rsa:2048 -nodes -days 2 -subj "/CN=localhost" -addext "subjectAltName=DNS:localhost" \
    -keyout "$KEY/key.pem" -out "$KEY/cert.pem" 2>/dev/null &&
  openssl pkcs12 -export -inkey "$KEY/key.pem" -in "$KEY/cert.pem" -out "$OUT/localhost.pfx" -passout pass:HostExample \
    -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 || { rm -rf "$KEY"; echo "openssl failed"; exit 1; }
  rm -rf "$KEY"
fi

if [ -n "$SERVER" ]; then
  LOG=$OUT/$(basename "$SERVER" .exe).log
  mono "$SERVER" "${ARGS[@]}" >"$LOG" 2>&1 &
  SERVER_PID=$!
  trap 'kill $SERVER_PID 2>/dev/null; wait $SERVER_PID 2>/dev/null' EXIT
  for i in $(seq 1 100); do   # the server writes its addresses once it listens
    grep -q "$READY" "$LOG" 2>/dev/null && break
    kill -0 $SERVER_PID 2>/dev/null || { echo "stand-in server did not start:"; cat "$LOG"; exit 1; }
    sleep 0.1
  done
  head -1 "$LOG"
fi

cd "$OUT"
mono HostExample.exe "$@"
rc=$?
exit $rc
