#!/usr/bin/env bash
# Installs what is missing, starts the stand-ins of stubs/, builds the library and its tests and
# runs them under Xvfb and Mono.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/iniciar.sh
dotnet build tests -c Release -nologo -v q
paquetes=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
set +e
# Now and then Mono can't open Xvfb's display, and then every test of that run fails on it: run
# them again after a pause.
for intento in 1 2 3; do
  timeout 1200 xvfb-run -a mono "$paquetes/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
    tests/bin/Release/net48/AlumnosFaltanCalificaciones.Pruebas.dll -noshadow | tee /tmp/pruebas.log
  estado=${PIPESTATUS[0]}
  grep -q "Could not open display" /tmp/pruebas.log || break
  sleep 10
done
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\).*/\1 \2 \3/p' /tmp/pruebas.log |
  { read -r total errores fallidas && echo "$((total - fallidas)) passed, $((fallidas + errores)) failed"; }
exit "$estado"
