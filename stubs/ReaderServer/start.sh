#!/bin/bash
# Stand-in for the access-control server, for local testing only.
# Starts the stand-in with TLS: sets up its certificate and this machine's trust in it (setup-tls.sh), then runs
# the server with the certificate. Needs root. Extra arguments go to the server (e.g. /data=<folder>).
# It builds nothing: run `dotnet build` in this folder first.
set -euo pipefail
HERE="$(cd "$(dirname "$0")" && pwd)"
EXE="$HERE/bin/Debug/net48/ReaderServer.exe"

if [ ! -f "$EXE" ]; then
    echo "Not built: run 'cd $HERE && dotnet build' first." >&2
    exit 1
fi
"$HERE/setup-tls.sh"
# Run the server with the certificate.
MONO_IOMAP=all exec mono "$EXE" "/cert=$HERE/cert/server.pfx" "/cert_pass=readerserver-local" "$@"
