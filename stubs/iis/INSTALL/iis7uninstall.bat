#!/bin/sh
# Stand-in for the agent's INSTALL\iis7uninstall.bat: IISAgentuninstaller / IISAgentinstaller fill in $INSTALLDIR$ (in place) and run it.
# It removes the LorviLinAuth application that iis7setup.bat added ($INSTALLDIR$ is the agent folder).
"$windir/system32/inetsrv/APPCMD.exe" delete app "Default Web Site/LorviLinAuth"
