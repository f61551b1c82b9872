#!/usr/bin/env bash
# Starts the service stand-in (stubs/ServiceStandIn) in the background: builds it when needed, waits
# until it answers, makes Mono trust the certificate it made and records its process id.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
out="$here/ServiceStandIn/out"
bash "$here/stop.sh"
dotnet build "$here/ServiceStandIn" -c Release -o "$out" -nologo -v q >/dev/null
port=$(grep -o '"HttpsPort": *[0-9]*' "$here/ServiceStandIn/standin.settings.json" | grep -o '[0-9]*$')
rm -f "$out/standin-cert.pem"
nohup dotnet "$out/ServiceStandIn.dll" "$here/ServiceStandIn/standin.settings.json" "$out/standin-cert.pem" >"$out/standin.log" 2>&1 &
echo $! >"$out/standin.pid"
for _ in $(seq 1 60); do
    if [ -s "$out/standin-cert.pem" ] && (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then
        cert-sync --user "$out/standin-cert.pem" >/dev/null
        echo "service stand-in started on port $port (pid $(cat "$out/standin.pid"))"
        exit 0
    fi
    sleep 1
done
echo "service stand-in did not start; see $out/standin.log" >&2
exit 1
