#!/usr/bin/env bash
# Prepara esta máquina para compilar y probar Compartida: Mono de los paquetes de Debian, cuando falta.
set -euo pipefail
if ! command -v mono >/dev/null || [ ! -f /usr/lib/mono/4.5/Mono.Data.Sqlite.dll ]; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-complete libsqlite3-0
fi
# openssl: el sustituto SMTP (stubs/Smtp) hace con él su certificado cada vez que arranca.
if ! command -v openssl >/dev/null; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q openssl
fi
# Sustituto del registro de Windows para regresaRUTAValida: la clave HKLM\Hardware\Description\System\CentralProcessor\0
# (valor Identifier), que todo Windows tiene y Mono no. Mono guarda HKLM en /etc/mono/registry/LocalMachine (la carpeta
# registry junto a la de machine.config, o $MONO_REGISTRY_PATH): cada clave, una carpeta en minúsculas con su values.xml.
clave="${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/hardware/description/system/centralprocessor/0"
if ! grep -qs 'name="Identifier"' "$clave/values.xml"; then
  mkdir -p "$clave"
  printf '%s\n' '<values>' '<value name="Identifier"' 'type="string">Intel64 Family 6 Model 85 Stepping 7</value>' \
    '</values>' > "$clave/values.xml"
fi
