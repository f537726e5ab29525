#!/bin/sh
# Stand-in for the agent's INSTALL\iis7setup.bat: IISAgentinstaller setupiis fills in $INSTALLDIR$ (in place) and runs it.
# It adds the LorviLinAuth application (the web login, WEB\webauth.exe) to the default site.
"$windir/system32/inetsrv/APPCMD.exe" add app "/site.name:Default Web Site" /path:/LorviLinAuth "/physicalPath:$INSTALLDIR$WEB"
