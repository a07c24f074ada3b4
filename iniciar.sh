#!/bin/sh
# iniciar.sh: compila y arranca QuadaLin aquí, dentro de la red privada (aislado.sh), con sus stand-ins:
# el servidor de cuentas en 127.0.0.1:3000 (datos en ejecucion/servidor; termina con el programa),
# adb en LocalApplicationData (el que Mono corre lee devices.txt y SERIAL.log de ejecucion/datos/),
# PresentMon junto al programa y shutdown primero en el PATH. Sin DISPLAY usa Xvfb (1600x900) con trayer.
# QUADALIN_HWMON elige la raíz de hwmon (por defecto /sys/class/hwmon).
set -e
cd "$(dirname "$0")"
if [ "${INICIAR_DENTRO:-}" != 1 ]; then
  dotnet build QuadaLin.slnx
  R=$PWD/ejecucion
  mkdir -p "$R/path" "$R/datos/Android/Sdk/platform-tools" "$R/servidor"
  cp src/bin/Debug/net48/* stubs/PresentMon/bin/Debug/net48/PresentMon.exe "$R/"
  cp stubs/shutdown/bin/Debug/net48/shutdown.exe "$R/path/" && chmod +x "$R/path/shutdown.exe"
  # BuscarAdb ve la ruta con "/" (MONO_IOMAP) y Mono la ejecuta tal cual, con "\": van las dos.
  cp stubs/adb/bin/Debug/net48/adb.exe "$R/datos/Android/Sdk/platform-tools/adb.exe"
  cp stubs/adb/bin/Debug/net48/adb.exe "$R/datos/Android\\Sdk\\platform-tools\\adb.exe"
  [ -f "$R/frames.txt" ] || echo 16.67 > "$R/frames.txt"
  [ -f "$R/servidor/cuentas.txt" ] || echo "demo@ejemplo.example demo123 user" > "$R/servidor/cuentas.txt"
  [ -f "$R/servidor/version.json" ] || echo '{"version":"3.6"}' > "$R/servidor/version.json"
  INICIAR_DENTRO=1 exec ./aislado.sh "$0" "$@"
fi
R=$PWD/ejecucion
mono stubs/ServidorCuentas/bin/Debug/net48/ServidorCuentas.exe "$R/servidor" 3000 >"$R/servidor.txt" 2>&1 &
trap "kill $! 2>/dev/null" EXIT INT TERM
cd "$R"
export MONO_IOMAP=all COOLWORDPC_SERVIDOR=http://127.0.0.1:3000 XDG_DATA_HOME="$R/datos" PATH="$R/path:$PATH"
if [ -n "${DISPLAY:-}" ]; then
  mono QuadaLin.exe --barra
  exit
fi
xvfb-run -a -s "-screen 0 1600x900x24" sh -c \
  'trayer --edge bottom --align right --widthtype pixel --width 100 --heighttype pixel --height 32 >/dev/null 2>&1 & mono QuadaLin.exe --barra'
