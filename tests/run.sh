#!/usr/bin/env bash
# Builds the library, the stand-ins and the tests, starts the stand-ins on this machine (SQL Server on
# 127.0.0.1:14330, gateway and HTTPS proxy on 127.0.0.1:18080), runs the tests, then stops them.
set -euo pipefail
cd "$(dirname "$0")/.."
work=$(mktemp -d)
dotnet build stubs -nologo -v q
dotnet build tests -nologo -v q
dotnet stubs/bin/Debug/net10.0/Stubs.dll --sql-port 14330 --db "$work/xcarrier.db" --gateway-port 18080 \
  --cert "$work/gateway.pem" --tls-host xcarrier.test.example src/Schema.sql > "$work/stubs.log" 2>&1 &
stubs=$!
trap 'kill $stubs; rm -rf "$work"' EXIT
for _ in $(seq 150); do grep -q "stand-ins ready" "$work/stubs.log" && break; sleep 0.2; done
grep -q "stand-ins ready" "$work/stubs.log" || { cat "$work/stubs.log"; exit 1; }
HTTPS_PROXY=http://127.0.0.1:18080 SSL_CERT_FILE="$work/gateway.pem" dotnet test tests --no-build -nologo
