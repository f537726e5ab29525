#!/bin/sh
# Stand-in for the agent's IIS7Admin\disablesite.bat: LorviLinIISAgent admin.disablesite fills in $SITENAME$, writes
# disablesitetmp.bat and runs it. It turns the LorviLin ISAPI filter off for the site.
"$windir/system32/inetsrv/APPCMD.exe" set config "$SITENAME$" -section:isapiFilters "/-[name='LorviLinFilter']"
