#!/usr/bin/env bash
# Compila todo y corre las pruebas (xunit bajo Mono, con Xvfb) contra una base recién cargada desde db/.
set -euo pipefail
raiz=$(cd "$(dirname "$0")/.." && pwd)
export MSBUILDDISABLENODEREUSE=1 DOTNET_CLI_USE_MSBUILD_SERVER=0 UseSharedCompilation=false
dotnet build "$raiz/AddonCalidad.slnx" -c Release -v q -nologo
bash "$raiz/scripts/servicios.sh" --pruebas
runner=$(find ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48 -name xunit.console.exe | head -1)
rm -rf /tmp/addon-eventlog && mkdir -p /tmp/addon-eventlog
export LANG=es_CL.UTF-8 MONO_IOMAP=all MONO_EVENTLOG_TYPE=local:/tmp/addon-eventlog
rc=0
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" "$raiz/tests/bin/Release/net48/AddonCalidad.Tests.dll" -parallel none -noshadow "$@" | tee /tmp/pruebas.log || rc=$?
n=$(grep -oP 'Total: \K[0-9]+' /tmp/pruebas.log | tail -1); f=$(grep -oP 'Failed: \K[0-9]+' /tmp/pruebas.log | tail -1)
echo "$((${n:-0} - ${f:-0})) passed, ${f:-0} failed"
exit $rc
