#!/bin/sh
# CGI interpreter for the web server stand-in: lighttpd hands setenv names to CGI programs upper-cased
# (WINDIR), while the programs read %windir% by its Windows spelling; pass it on as windir and run mono.
windir="${windir:-$WINDIR}" exec /usr/bin/mono "$@"
