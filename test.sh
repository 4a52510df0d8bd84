#!/usr/bin/env bash
# Installs what is missing (Mono, Xvfb, libgdiplus, Azurite), builds every project, starts Azurite,
# runs every test under Mono and Xvfb, stops Azurite, and ends with "N passed, N failed".
set -u
cd "$(dirname "$0")"
ROOT=$PWD
need=""
for p in mono-complete xvfb xauth libgdiplus; do dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"; done
if [ -n "$need" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null || exit 1
fi
[ -x .tools/node_modules/.bin/azurite-blob ] || npm install --silent --no-audit --no-fund --prefix .tools azurite@3.37.0 >/dev/null || exit 1

dotnet build Solneria.slnx -nologo -v q -clp:ErrorsOnly || exit 1

# Azurite's blob server on 127.0.0.1:10000, in a temporary folder, stopped by its own process id
# (one already listening there is used as it is).
if ! (echo >/dev/tcp/127.0.0.1/10000) 2>/dev/null; then
  AZDIR=$(mktemp -d)
  .tools/node_modules/.bin/azurite-blob --location "$AZDIR" --blobHost 127.0.0.1 --blobPort 10000 \
    --skipApiVersionCheck --loose --silent >"$AZDIR.log" 2>&1 &
  AZPID=$!
  trap 'kill $AZPID 2>/dev/null; wait $AZPID 2>/dev/null; rm -rf "$AZDIR" "$AZDIR.log"' EXIT
  for i in $(seq 1 100); do (echo >/dev/tcp/127.0.0.1/10000) 2>/dev/null && break; sleep 0.2; done
fi

# Mono reads Windows paths; the stand-ins in stubs/ (explorer.exe) come first on PATH.
export MONO_IOMAP=all PATH="$ROOT/stubs:$PATH"
XUNIT=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
OUT=$(mktemp)
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$XUNIT" tests/Solneria.Tests/bin/Debug/net48/Solneria.Tests.dll \
  -noshadow -parallel none "$@" 2>&1 | tee "$OUT"
rc=${PIPESTATUS[0]}
# The runner's summary "Total: T, Errors: E, Failed: F, Skipped: S" as "N passed, N failed".
sum=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$OUT" | tail -1 | tr -dc '0-9 ')
set -- $sum
if [ $# -eq 4 ]; then echo "$(($1 - $2 - $3 - $4)) passed, $(($2 + $3)) failed"; else echo "0 passed, 1 failed"; rc=1; fi
rm -f "$OUT"
exit $rc
