#!/bin/sh
# aislado.sh: corre un comando en una red privada (namespaces de red y de montajes, hace falta root):
# loopback y un par veth v0/v1 con 10.77.0.1/24 en v0; /sys se remonta para que Mono vea esas interfaces.
# Lo que QuadaLin escanea (/24 en TCP 5058) o difunde (UDP 5056) se queda en esta máquina.
# Uso: ./aislado.sh COMANDO [ARGS...]
if [ "${AISLADO_DENTRO:-}" != 1 ]; then
  AISLADO_DENTRO=1 exec unshare -n -m "$0" "$@"
fi
ip link set lo up
ip link add v0 type veth peer name v1
ip addr add 10.77.0.1/24 dev v0
ip link set v0 up
ip link set v1 up
mount -t sysfs sysfs /sys
exec "$@"
