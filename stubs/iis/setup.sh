#!/bin/sh
# Sets up the IIS agent's surroundings in DEST (a scratch folder) for LorviLinIISAgent/IISAgentuninstaller/IISAgentinstaller, with the stand-ins of
# stubs/iis placed where the code runs them:
#   DEST/windir   %windir%: seiis.ini (a copy of install/windir/seiis.ini plus IIS7AdminPath and webauthPath of
#                 the agent folder), system32\inetsrv\APPCMD.exe and InetMgr.exe, inetsrv\config (IIS state:
#                 sites "Default Web Site" (id 1, app /RDWeb in pool RDWebAccess) and "Intranet" (id 2))
#   DEST/bin      iisreset, powershell, cscript, regsvr32 (put first on PATH)
#   DEST/agent    the agent's install folder: IIS7Admin\*.bat, INSTALL\ (iissetup.exe, iis7setup.bat,
#                 iis7uninstall.bat, gacutilx64\gacutil.exe), RemoteDesktopGateway\regread, WEBAUTHTEMPLATE and
#                 SAMPLES\RemoteDesktop2012R2 (the sample install's web login pages), ADFS\ (+2012\, 2016\)
# Prints the environment the programs need. Usage: sh stubs/iis/setup.sh DEST
set -e
STUBS=$(cd "$(dirname "$0")" && pwd -P)
ROOT=$(dirname "$(dirname "$STUBS")")
DEST=$(mkdir -p "$1" && cd "$1" && pwd)
W=$DEST/windir A=$DEST/agent T=$STUBS/iistools.py
mkdir -p "$W/system32/inetsrv/config" "$DEST/bin" "$A/IIS7Admin" "$A/INSTALL/gacutilx64" "$A/RemoteDesktopGateway" \
         "$A/WEB" "$A/SAMPLES/RemoteDesktop2012R2" "$A/ADFS/2012" "$A/ADFS/2016"
cp "$ROOT/install/windir/seiis.ini" "$W/seiis.ini"
printf 'IIS7AdminPath=%s\\IIS7Admin\r\nwebauthPath=%s/WEB\\webauth.exe' "$A" "$A" >> "$W/seiis.ini"
for t in APPCMD.exe InetMgr.exe; do ln -sf "$T" "$W/system32/inetsrv/$t"; done
for t in iisreset powershell cscript regsvr32; do ln -sf "$T" "$DEST/bin/$t"; done
ln -sf "$T" "$A/INSTALL/iissetup.exe"; ln -sf "$T" "$A/INSTALL/gacutilx64/gacutil.exe"; ln -sf "$T" "$A/RemoteDesktopGateway/regread"
printf 'SITE\tDefault Web Site\t1\nAPP\tDefault Web Site/\tDefaultAppPool\t\nAPP\tDefault Web Site/RDWeb\tRDWebAccess\t\nSITE\tIntranet\t2\nAPP\tIntranet/\tIntranetPool\t\n' \
  > "$W/system32/inetsrv/config/applicationHost.txt"
printf '<configuration>\n</configuration>\n' > "$W/system32/inetsrv/config/administration.config"
cp "$STUBS/IIS7Admin/enablesite.bat" "$A/IIS7Admin/enablesite64.bat"
cp -p "$STUBS/IIS7Admin/"*.bat "$A/IIS7Admin/"; cp -p "$STUBS/INSTALL/"*.bat "$A/INSTALL/"
# The code writes these two with StreamWriter before running them: made executable here, Linux keeps the mode.
: > "$A/IIS7Admin/enablesitetmp.bat"; : > "$A/IIS7Admin/disablesitetmp.bat"; chmod +x "$A/IIS7Admin/"*.bat
cp -r "$ROOT/install/data/WEBAUTHTEMPLATE" "$A/"
for p in auth accessdenied passcodeok; do cp "$ROOT/install/data/WEBAUTHTEMPLATE/$p.htm" "$A/SAMPLES/RemoteDesktop2012R2/"; done
# The AD FS adapter (LorviLinADFS): its build when there is one, else an empty file of that name for gacutil.
for d in ADFS ADFS/2012; do cp "$ROOT/LorviLinADFS/src/bin/Debug/LorviLinADFS.dll" "$A/$d/" 2>/dev/null || : > "$A/$d/LorviLinADFS.dll"; done
echo "export MONO_IOMAP=all windir=$W PATH=$DEST/bin:\$PATH"
