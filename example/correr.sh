#!/usr/bin/env bash
# Ejemplo: compila el sustituto de SQL Server (stubs/SqlServer) y el ejemplo, crea una base SQLite con esquema.sql y
# example/datos.sql, arranca el sustituto sobre ella en un puerto libre, corre el ejemplo bajo mono y detiene el sustituto.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q >/dev/null
dotnet build example/Ejemplo.vbproj -nologo -v q >/dev/null
carpeta=$(mktemp -d)
base="$carpeta/ejemplo.db"
python3 - "$base" stubs/SqlServer/esquema.sql example/datos.sql <<'PY'
import sqlite3, sys
cn = sqlite3.connect(sys.argv[1])
for archivo in sys.argv[2:]:
    cn.executescript(open(archivo, encoding="utf-8").read())
cn.commit()
PY
puerto=$(python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe "$puerto" "$base" >"$carpeta/sustituto.log" 2>&1 &
sustituto=$!
trap 'kill "$sustituto" 2>/dev/null; rm -rf "$carpeta"' EXIT
for _ in $(seq 100); do
  grep -q escuchando "$carpeta/sustituto.log" && break
  kill -0 "$sustituto" 2>/dev/null || { cat "$carpeta/sustituto.log"; exit 1; }
  sleep 0.1
done
mono example/bin/Debug/net48/Ejemplo.exe "$puerto" "${1:-250001}"
