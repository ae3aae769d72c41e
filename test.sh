#!/usr/bin/env bash
# Builds, starts the page on its own port (TEST_PORT, default 18080) with a fresh data folder,
# runs the tests in tests/ against it as a client would, and stops it.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
port="${TEST_PORT:-18080}"
data="$(mktemp -d)"
dotnet build "$here/tests" -nologo -v q -clp:ErrorsOnly
"$here/start.sh" "$port" "$data" > "$data.log" 2>&1 &
host=$!
trap 'kill $host; wait $host || true; rm -rf "$data" "$data.log"' EXIT
for i in $(seq 120); do
  curl -sf -o /dev/null "http://127.0.0.1:$port/default.aspx" && break
  kill -0 $host 2>/dev/null || { cat "$data.log"; exit 1; }
  sleep 1
done
WEBMAIL_URL="http://127.0.0.1:$port/default.aspx" WEBMAIL_DATA="$data" MONO_REGISTRY_PATH="$data/registry" \
  dotnet test "$here/tests" --no-build
