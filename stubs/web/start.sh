#!/usr/bin/env bash
# Starts the web server stand-in (lighttpd + mono CGI) for the suite's CGI programs on http://127.0.0.1/.
set -eu
root="$(cd "$(dirname "$0")/../.." && pwd)"
[ -f /tmp/security-lighttpd.pid ] && kill "$(cat /tmp/security-lighttpd.pid)" 2>/dev/null || true
SECURITY_ROOT="$root" lighttpd -f "$root/stubs/web/lighttpd.conf"
