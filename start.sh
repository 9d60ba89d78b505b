#!/bin/bash
# Starts the program on the stand-in installation in stubs/msts: records its path in the
# registry value that the simulator's installer sets (Mono keeps the registry as files), then
# runs the program under Mono in a virtual display.
set -e
cd "$(dirname "$0")"
dotnet build src/DynaTrax.vbproj -nologo -v q -clp:ErrorsOnly
key="/etc/mono/registry/LocalMachine/software/microsoft/microsoft games/train simulator/1.0"
mkdir -p "$key"
printf '<values>\n<value name="Path"\ntype="string">%s/</value>\n</values>\n' "$PWD/stubs/msts" > "$key/values.xml"
MONO_IOMAP=all xvfb-run -a mono src/bin/Debug/net48/DynaTrax.exe
