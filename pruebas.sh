#!/bin/sh
# pruebas.sh: compila todo (fuera de la red privada: ahí no hay registro de paquetes) y corre las pruebas
# dentro de ella, bajo Xvfb (1600x900) con una bandeja del sistema (trayer) para el icono de QuadaLin.
# Argumentos extra van a dotnet test (p. ej. --filter PruebasBarra).
set -e
cd "$(dirname "$0")"
dotnet build QuadaLin.slnx
exec ./aislado.sh xvfb-run -a -s "-screen 0 1600x900x24" sh -c \
  'trayer --edge bottom --align right --widthtype pixel --width 100 --heighttype pixel --height 32 >/dev/null 2>&1 & sleep 1; dotnet test QuadaLin.slnx --no-build "$@"' pruebas "$@"
