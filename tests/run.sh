#!/usr/bin/env bash
# Builds AEATCom, the stand-in and the tests, prepares the stand-in (stubs/setup.sh), starts it and
# an Xvfb display, and runs the tests under Mono with the xunit console runner. Needs root (port 443
# and /etc/hosts), Mono, Xvfb and xdotool (see .ci/run).
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/AEATCom.Tests.vbproj -nologo -v q
export AEATCOM_STUB_DIR="$PWD/stubs/.work"
stubs/setup.sh "$AEATCOM_STUB_DIR"

for i in $(seq 20); do (exec 3<>/dev/tcp/127.0.0.1/443) 2>/dev/null || break; sleep 0.5; done
HOME="$AEATCOM_STUB_DIR/server-home" mono stubs/AEATStub/bin/Debug/net48/AEATStub.exe stubs/AEATStub/registro.txt \
  > "$AEATCOM_STUB_DIR/stub.log" 2>&1 &
PIDS=$!
n=99; while [ -e /tmp/.X11-unix/X$n ] || [ -e /tmp/.X$n-lock ]; do n=$((n+1)); done
Xvfb :$n -screen 0 1280x1024x24 -nolisten tcp > /dev/null 2>&1 &
PIDS="$PIDS $!"
trap 'kill $PIDS 2>/dev/null || true' EXIT
export DISPLAY=:$n
for i in $(seq 60); do grep -q escuchando "$AEATCOM_STUB_DIR/stub.log" && break; sleep 0.5; done
grep -q escuchando "$AEATCOM_STUB_DIR/stub.log" || { cat "$AEATCOM_STUB_DIR/stub.log"; exit 1; }

RUNNER="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
mono "$RUNNER" tests/bin/Debug/net48/AEATCom.Tests.dll -noshadow "$@"
