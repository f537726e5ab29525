#!/bin/sh
# Stand-in for the agent's IIS7Admin\enablesite.bat (and enablesite64.bat): LorviLinIISAgent admin.enablesite fills in
# $SITENAME$, $WEBPATH$ and $FILTERPATH$, writes enablesitetmp.bat and runs it. It turns the LorviLin ISAPI
# filter on for the site and adds the site's LorviLinAuth application (webauth.exe's folder).
"$windir/system32/inetsrv/APPCMD.exe" set config "$SITENAME$" -section:isapiFilters "/+[name='LorviLinFilter',path='$FILTERPATH$']"
"$windir/system32/inetsrv/APPCMD.exe" add app "/site.name:$SITENAME$" /path:/LorviLinAuth "/physicalPath:$WEBPATH$"
