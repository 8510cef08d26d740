#!/bin/bash
# Starts one program from its build output: ./start.sh client | server | config [its arguments].
# Builds first when it is not built. The client and the server read the Server.dat beside them:
# when there is none, the configuration tool's command line writes one for this machine, which is
# copied beside the program with the tool's License.dat (the licence key typed in the tool).
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
CONFIG=CalteFen/src/bin/Release/net48
case "$1" in
    client) DIR=Client/bin/Release/net48; EXE=Client.exe ;;
    server) DIR=TalleRel/src/bin/Release/net48; EXE=TalleRel.exe ;;
    config) DIR=$CONFIG; EXE=CalteFen.exe ;;
    *) echo "usage: $0 client|server|config [arguments]"; exit 2 ;;
esac
shift
[ -f "$DIR/$EXE" ] && [ -f "$CONFIG/CalteFen.exe" ] || dotnet build LANTAVIA.sln -c Release -nologo -v q
# The forms need a display; without one (a server's shell) the tool's command line runs under Xvfb.
ONDISPLAY=""
[ -n "$DISPLAY" ] || ONDISPLAY="xvfb-run -a"
if [ "$DIR" != "$CONFIG" ] && [ ! -f "$DIR/Server.dat" ]; then
    [ -f "$CONFIG/Server.dat" ] || (cd "$CONFIG" && $ONDISPLAY mono CalteFen.exe "|SERVERNAME=$(hostname)")
    cp "$CONFIG/Server.dat" "$DIR/"
    [ ! -f "$CONFIG/License.dat" ] || cp "$CONFIG/License.dat" "$DIR/"
fi
cd "$DIR"
exec mono "$EXE" "$@"
