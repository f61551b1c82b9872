#!/usr/bin/env bash
# Stops the service stand-in that start.sh started, by the process id it recorded.
pid_file="$(cd "$(dirname "$0")" && pwd)/ServiceStandIn/out/standin.pid"
if [ -f "$pid_file" ]; then
    kill "$(cat "$pid_file")" 2>/dev/null || true
    rm -f "$pid_file"
fi
