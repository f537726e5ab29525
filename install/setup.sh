#!/bin/sh
# Sample install set-up: points this checkout's install/ folder at itself and writes the
# registry values the programs read into Mono's registry (LocalMachine store:
# $MONO_REGISTRY_PATH/LocalMachine if set, else /etc/mono/registry/LocalMachine):
#   HKLM\Software\LorviLin\Security Server  InstallDir = <checkout>/install/
#   HKLM\Software\LorviLin\Radius Server    port=1812 debug=0 loopbackonly=1 enabled=1
#   HKLM\Software\LorviLin\Batch Server     debug=0
# It also sets DataDirectory (local.ini) and WebTemplateDir (windir/seiis.ini) to absolute
# paths and creates the empty data folders. Programs then need: MONO_IOMAP=all and
# windir=<checkout>/install/windir (printed at the end).
set -e
INSTALL=$(cd "$(dirname "$0")" && pwd)
DATA="$INSTALL/data"
sed -i "s#^DataDirectory=.*\$#DataDirectory=$DATA\r#" "$INSTALL/local.ini"
sed -i "s#^WebTemplateDir=.*\$#WebTemplateDir=$DATA/WEBAUTHTEMPLATE\r#" "$INSTALL/windir/seiis.ini"
for d in SMSREQ LOG BACKUP MESSAGES MAILBOX GATEWAYRESPONCE SMSGATEWAY_TMP LOCALADMINTMP CONTROL/ICE \
         RADIUS/NAS CONNECTOROUT CONNECTORIN SENDERS Billing; do mkdir -p "$DATA/$d"; done

if [ -n "$MONO_REGISTRY_PATH" ]; then LM="$MONO_REGISTRY_PATH/LocalMachine"; else LM=/etc/mono/registry/LocalMachine; fi
key() { mkdir -p "$LM/software/lorvilin/$1"; printf '<values>\n%s</values>\n' "$2" > "$LM/software/lorvilin/$1/values.xml"; }
str() { printf '<value name="%s"\ntype="string">%s</value>\n' "$1" "$2"; }
int() { printf '<value name="%s"\ntype="int">%s</value>\n' "$1" "$2"; }
key "security server" "$(str InstallDir "$INSTALL/")"
key "radius server" "$(int port 1812; int debug 0; int loopbackonly 1; int enabled 1)"
key "batch server" "$(int debug 0)"
echo "export MONO_IOMAP=all windir=$INSTALL/windir"
