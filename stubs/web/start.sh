#!/usr/bin/env bash
# Starts the web server stand-in (lighttpd + mono CGI) for the suite's CGI programs on http://127.0.0.1/.
set -eu
root="$(cd "$(dirname "$0")/../.." && pwd)"
export SECURITY_ROOT="$root" SECURITY_INSTALL="${SECURITY_INSTALL:-$root/install}" SECURITY_PORT="${SECURITY_PORT:-80}"
pid="/tmp/security-lighttpd-$SECURITY_PORT.pid"
[ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null || true
lighttpd -f "$root/stubs/web/lighttpd.conf"
