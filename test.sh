#!/usr/bin/env bash
# Builds and runs the tests, installing Debian's packages where missing.
set -e
cd "$(dirname "$0")"
need=""
for p in mono-devel libmono-system-windows-forms4.0-cil xvfb xauth socat gcc; do
    dpkg -s $p >/dev/null 2>&1 || need="$need $p"
done
[ -z "$need" ] || { apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y $need; }
xvfb-run -a stubs/device tests/bin/Debug/net48 dotnet test tests
