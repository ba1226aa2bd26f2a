#!/usr/bin/env bash
# Builds All.sln (net48, dotnet SDK) and runs every test project under Mono with the xunit console runner.
# Run from anywhere as root:  bash test.sh
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1 DOTNET_SKIP_FIRST_TIME_EXPERIENCE=1
export MONO_IOMAP=all                          # backslash paths in the program's code
export FONTCONFIG_FILE=$ROOT/.ci/fonts.conf    # Windows form fonts -> Liberation Sans
LOG=$ROOT/.ci/logs; mkdir -p "$LOG"

# Inner step of 3. (below): runs each test assembly in its own runner process.
if [ "${1:-}" = "--run-tests" ]; then
  shift
  XUNIT=$1; shift
  for dll in "$@"; do
    name=$(basename "$dll" .dll)
    mono "$XUNIT" "$dll" -noshadow -parallel none -verbose -xml "$LOG/$name.xml" >"$LOG/$name.log" 2>&1 &
    pid=$!; waited=0; finished=0
    while kill -0 $pid 2>/dev/null && [ $waited -lt 1200 ]; do
      if grep -q "^  Finished: " "$LOG/$name.log"; then
        finished=$((finished + 1)); [ $finished -gt 60 ] && break
      fi
      sleep 1; waited=$((waited + 1))
    done
    if kill -0 $pid 2>/dev/null; then
      kill -9 $pid 2>/dev/null; wait $pid 2>/dev/null || true
      passed=$(grep -c "\[FINISHED\]" "$LOG/$name.log" || true); failed=$(grep -c "\[FAIL\]" "$LOG/$name.log" || true)
      [ $finished -gt 0 ] || failed=$((failed + 1))
      echo "$name: runner stopped after its tests ended ($((passed - failed)) passed, $failed failed)" >>"$LOG/$name.log"
      echo "<assembly name=\"$name\" passed=\"$((passed - failed))\" failed=\"$failed\" errors=\"0\" />" >"$LOG/$name.xml"
    else
      wait $pid || true
      [ -f "$LOG/$name.xml" ] || echo "<assembly name=\"$name\" passed=\"0\" failed=\"1\" errors=\"0\" />" >"$LOG/$name.xml"
    fi
    grep -aE "\[FAIL\]|Total:|runner stopped" "$LOG/$name.log" || tail -20 "$LOG/$name.log"
  done
  exit 0
fi

# 1. Debian packages
PKGS="mono-devel xvfb xauth imagemagick xdotool gcc libc6-dev libsqlite3-0 zlib1g zlib1g-dev fonts-dejavu-core fonts-liberation2"
missing=""
for p in $PKGS; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  echo "installing:$missing"
  { apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends $missing; } \
    >"$LOG/apt.log" 2>&1 || { tail -40 "$LOG/apt.log"; exit 1; }
fi
# The VB runtime for Mono comes with the machine image; no Debian package ships it.
VBRT=/usr/lib/mono/gac/Microsoft.VisualBasic/10.0.0.0__b03f5f7f11d50a3a/Microsoft.VisualBasic.dll
[ -f "$VBRT" ] || { echo "FATAL: $VBRT missing: VB assemblies cannot run under Mono on this machine"; exit 1; }

# 2. build (native stand-ins are built by MSBuild via gcc)
if ! dotnet build All.sln -c Debug -nologo -v:minimal -clp:NoSummary >"$LOG/build.log" 2>&1; then
  grep -E ": error " "$LOG/build.log" | sort -u | head -100; echo "BUILD FAILED (full log: .ci/logs/build.log)"
  echo "0 passed, 1 failed"; exit 1
fi

# 3. tests under Mono, inside Xvfb, one runner process per test assembly.
# Mono can hang unloading a test AppDomain once its tests have finished (a thread abort inside the timer
# scheduler); a runner that has printed "Finished:" and hangs there is stopped and its results are read
# from its verbose log instead of its XML.

dotnet restore .ci/runner/runner.csproj -v:quiet >"$LOG/runner-restore.log" 2>&1 || { cat "$LOG/runner-restore.log"; exit 1; }
XUNIT=$(dotnet msbuild .ci/runner/runner.csproj -nologo -getProperty:Pkgxunit_runner_console)/tools/net48/xunit.console.exe
mapfile -t DLLS < <(find . -path '*/tests/*/bin/Debug/net48/*.Tests.dll' | sort)
[ ${#DLLS[@]} -gt 0 ] || { echo "no test assemblies found"; exit 1; }
rm -f "$LOG"/*.xml
timeout 3600 xvfb-run -a -s "-screen 0 1280x1024x24" bash "$ROOT/test.sh" --run-tests "$XUNIT" "${DLLS[@]}" || true

# 4. summary line
awk '/<assembly /{ for (i = 1; i <= NF; i++) if (split($i, kv, "=") == 2) { gsub(/"/, "", kv[2]); s[kv[1]] += kv[2] } }
     END { printf "%d passed, %d failed\n", s["passed"], s["failed"] + s["errors"]; exit (s["failed"] + s["errors"] > 0 || s["passed"] == 0) }' \
  $(for d in "${DLLS[@]}"; do echo "$LOG/$(basename "$d" .dll).xml"; done) 2>/dev/null || { rc=1; }
exit ${rc:-0}
