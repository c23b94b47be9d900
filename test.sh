#!/usr/bin/env bash
# Installs what is missing from Debian, builds and starts the services (start.sh), then runs the tests.
set -euo pipefail
cd "$(dirname "$0")"
missing=$(for p in mono-complete mono-fastcgi-server4 nginx-light postgresql curl; do dpkg -s $p > /dev/null 2>&1 || echo $p; done)
[ -z "$missing" ] || { apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing; }
./start.sh
dotnet test tests/Tests.vbproj
