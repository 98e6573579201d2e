#!/usr/bin/env bash
# Builds everything and runs the tests under Mono with the stand-ins of stubs/. The tests need an
# X display: without DISPLAY, an Xvfb of their own is started on :97.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/build.sh
. stubs/env.sh
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :97 -screen 0 1280x800x24 >/dev/null 2>&1 &
  xvfb=$!
  trap 'kill $xvfb 2>/dev/null || true' EXIT
  export DISPLAY=:97
  sleep 1
fi
dotnet test tests --no-build
