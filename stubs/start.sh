#!/usr/bin/env bash
# Start command for this machine: builds and starts the server stand-in (stubs/Server, standing in
# for the mobile web service and the socket server) on free loopback ports, points the app's
# settings at it, runs the device stand-in (stubs/Device) in the foreground, and stops the server
# when the device quits.
set -euo pipefail
cd "$(dirname "$0")/.."

dotnet build stubs/Server/Server.csproj -nologo -v q -c Debug >&2

envfile="$(mktemp -u "${TMPDIR:-/tmp}/ralnelor-server.XXXXXX")"
dotnet stubs/Server/bin/Debug/net10.0/Server.dll --env-file "$envfile" &
server=$!
trap 'kill "$server" 2>/dev/null || true; wait "$server" 2>/dev/null || true; rm -f "$envfile"' EXIT

for _ in $(seq 1 300); do
    [ -f "$envfile" ] && break
    kill -0 "$server" 2>/dev/null || { echo "start.sh: the server stand-in did not start" >&2; exit 1; }
    sleep 0.1
done
[ -f "$envfile" ] || { echo "start.sh: the server stand-in did not start" >&2; exit 1; }
# shellcheck disable=SC1090
. "$envfile"
echo "server stand-in: $RALNELOR_APP_URL, socket $RALNELOR_SOCKET_HOST:$RALNELOR_SOCKET_PORT" >&2

dotnet run --project stubs/Device
