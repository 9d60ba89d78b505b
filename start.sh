#!/bin/bash
# Starts the program on the stand-in installation in stubs/msts: records its path in the
# registry value that the simulator's installer sets (Mono keeps the registry as files), starts
# the web stand-in of stubs/web, then runs the program under Mono in a virtual display with
# http_proxy pointing at the stand-in.
set -e
cd "$(dirname "$0")"
dotnet build src/DynaTrax.vbproj -nologo -v q -clp:ErrorsOnly
dotnet build stubs/web/WebStandIn.vbproj -nologo -v q -clp:ErrorsOnly
key="/etc/mono/registry/LocalMachine/software/microsoft/microsoft games/train simulator/1.0"
mkdir -p "$key"
printf '<values>\n<value name="Path"\ntype="string">%s/</value>\n</values>\n' "$PWD/stubs/msts" > "$key/values.xml"
mono stubs/web/bin/Debug/net48/WebStandIn.exe stubs/web/files 8077 &
trap "kill $!" EXIT
http_proxy=http://127.0.0.1:8077/ MONO_IOMAP=all xvfb-run -a mono src/bin/Debug/net48/DynaTrax.exe
