#!/usr/bin/env bash
# Prepara esta máquina para compilar y probar Compartida: Mono de los paquetes de Debian, cuando falta.
set -euo pipefail
if ! command -v mono >/dev/null || [ ! -f /usr/lib/mono/4.5/Mono.Data.Sqlite.dll ]; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-complete libsqlite3-0
fi
