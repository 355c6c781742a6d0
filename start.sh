#!/usr/bin/env bash
# Starts Meltavia on this machine: builds it if needed, starts the SQL Server stand-in on 127.0.0.1, prepares the
# program's folder (My.Settings.AppDrive, /MELTAVIA) with a demo company DEMO (user ADMIN, password ADMIN) and the
# CONFIG catalog of screens, then opens FR_INICIO. Run it as a user who may create /MELTAVIA.
set -u
cd "$(dirname "$0")"
raiz=/MELTAVIA puerto=1433
[ -f src/bin/Debug/net48/Meltavia.exe ] || dotnet build Meltavia.slnx -v q -nologo || exit 1
export PATH="$PWD/stubs/osql:$PWD/stubs/Notepad:$PATH" MONO_IOMAP=all LANG=es_ES.UTF-8
locale -a 2>/dev/null | grep -qi '^es_ES.utf8$' || { DEBIAN_FRONTEND=noninteractive apt-get install -y -qq locales >/dev/null
  sed -i 's/^# *es_ES.UTF-8 UTF-8/es_ES.UTF-8 UTF-8/' /etc/locale.gen && locale-gen >/dev/null; }
mkdir -p "$raiz/WSOFYS-7" "$raiz/SOFYSDAT/DEMO" "$raiz/SQLDATOS"
cp -n src/WSOFYS-7/* "$raiz/WSOFYS-7/"
if ! (echo >/dev/tcp/127.0.0.1/$puerto) 2>/dev/null; then
  nohup dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll $puerto "$raiz/SQLDATOS" >"$raiz/SQLDATOS/servidor.log" 2>&1 &
  for i in $(seq 50); do (echo >/dev/tcp/127.0.0.1/$puerto) 2>/dev/null && break; sleep 0.2; done
fi
if [ ! -f "$raiz/SQLDATOS/CONFIG.db" ]; then
  printf 'CREATE DATABASE CONFIG\nGO\n' >"$raiz/SQLDATOS/config.sql"
  printf "RESTORE DATABASE DEMO FROM DISK = '%s' WITH REPLACE\nGO\n" "$raiz\\WSOFYS-7\\VACIA12.bak" >"$raiz/SQLDATOS/demo.sql"
  osql -S 127.0.0.1 -U sa -P sa -i "$raiz/SQLDATOS/config.sql" -o "$raiz/SQLDATOS/config.txt"
  osql -S 127.0.0.1 -U sa -P sa -d CONFIG -i src/WSOFYS-7/CONFIG.SQL -o "$raiz/SQLDATOS/CONFIG.SQL.txt"
  osql -S 127.0.0.1 -U sa -P sa -i "$raiz/SQLDATOS/demo.sql" -o "$raiz/SQLDATOS/demo.txt"
  echo "SQLSERVER|127.0.0.1|DEMO|sa|sa" >"$raiz/SOFYSDAT/DEMO/SOFYSSQL.TXT"
  grep -q '^DEMO|' "$raiz/WSOFYS-7/CONFIG.TXT" 2>/dev/null || printf '\nDEMO|%s\n' "$raiz\\SOFYSDAT\\DEMO" >>"$raiz/WSOFYS-7/CONFIG.TXT"
fi
exec mono src/bin/Debug/net48/Meltavia.exe
