#!/bin/sh
# CGI interpreter for the web server stand-in: lighttpd hands setenv names to CGI programs upper-cased
# (WINDIR), while the programs read %windir% by its Windows spelling; pass it on as windir and run mono.
# mono runs as a child, not in this shell's place: lighttpd ends the process it started once the reply is
# complete, while IIS lets a CGI program run to its end (wipes, audit lines and mails after the reply).
windir="${windir:-$WINDIR}" /usr/bin/mono "$@"
