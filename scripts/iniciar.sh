#!/usr/bin/env bash
# Abre una pantalla del add-on como la abren sus usuarios:
#   scripts/iniciar.sh diseno CODSII [IDDISEÑO] | documentos GRUPO CODDOC | certificados | cuentas PERIODO TIPO [ITEM UNINEG]
set -euo pipefail
raiz=$(cd "$(dirname "$0")/.." && pwd)
export MSBUILDDISABLENODEREUSE=1 DOTNET_CLI_USE_MSBUILD_SERVER=0 UseSharedCompilation=false
bash "$raiz/scripts/servicios.sh"
[ -f "$raiz/src/bin/Release/net48/AddonCalidad.exe" ] || dotnet build "$raiz/src" -c Release -v q -nologo >/dev/null
mkdir -p /tmp/addon-eventlog
export LANG=es_CL.UTF-8 MONO_IOMAP=all MONO_EVENTLOG_TYPE=local:/tmp/addon-eventlog
exec mono "$raiz/src/bin/Release/net48/AddonCalidad.exe" "$@"
