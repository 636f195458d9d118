#!/usr/bin/env bash
# The stand-in COSS machine. Lays out in DIR a Windows machine as the upgrade program finds it: its registry
# (DIR/registry, the MONO_REGISTRY_PATH folder), the COSS install for PORT (DIR/coss, the program's folder
# DIR/coss/Upgrade beside port.txt), its SQL Server Express instance COSSNET<PORT> installed under DIR/pf by the
# SQL Server stand-in's own setup and running, with the COSSNET<PORT> database attached, and DIR/www, the
# download stand-in's folder.
#   machine.sh DIR PORT [VARIANT]   VARIANT: plain (2008 R2, the default), encrypted (NetLib), detached
#                                   (no instance, the database files in the support folder), noinstance,
#                                   2014, nokey (no COSS install key), random (random password encryption),
#                                   nodownload (nothing to download), uninstallfails (encrypted, the old
#                                   instance's setup failing), login (detached, an earlier SQL 2014 master
#                                   left holding the login)
#   machine.sh stop DIR             ends the services that run on the machine, by their process ids
set -eu
if [ "$1" = stop ]; then
  shopt -s nullglob
  for values in "$2"/registry/LocalMachine/system/currentcontrolset/services/*/values.xml; do
    pid=$(sed -n 's/^type="int">\([0-9]*\)<.*/\1/p' "$values")
    if [ -n "$pid" ] && grep -qs "$(realpath "$2")" "/proc/$pid/cmdline"; then
      kill "$pid" && echo "ended service $(basename "$(dirname "$values")"), process $pid"
    fi
  done
  exit 0
fi
m=$(realpath -m "$1") port=$2 variant=${3:-plain}
sqlserver="$(dirname "$(realpath "$0")")/SqlServer/bin/Debug/net48/SqlServer.exe" # the SQL Server stand-in
name=COSSNET$port sid=$(cat /proc/sys/kernel/random/uuid)
downloads="$m/www/http:/updates.example/downloads" # http.server takes the proxied URL as the path
rm -rf "$m"
mkdir -p "$m/coss/Upgrade" "$m/coss/Install/Logs" "$m/registry" "$downloads"
echo "$port" > "$m/coss/port.txt"
[ "$variant" = nodownload ] || cp "$sqlserver" "$downloads/SQLEXPR2014SP1_x86_ENU.exe"
export MONO_IOMAP=all MONO_REGISTRY_PATH="$m/registry"
[ "$variant" = uninstallfails ] && variant=encrypted failing=1
if [ "$variant" = login ]; then
  variant=detached
  leftover="$m/pf/Microsoft SQL Server/MSSQL12.$name/MSSQL/Data" # an earlier try's SQL 2014 master
  mkdir -p "$leftover"
  printf 'LOGIN\t%s\t%s\n' "$name" "$(cat /proc/sys/kernel/random/uuid)" > "$leftover/catalog.txt"
fi

# KEY NAME VALUE...: string values of an HKLM key, written as Mono keeps them
key() {
  local dir="$m/registry/LocalMachine/$(printf '%s' "$1" | tr 'A-Z\\' 'a-z/')"
  shift
  mkdir -p "$dir"
  { echo '<values>'; printf '<value name="%s"\ntype="string">%s</value>\n' "$@"; echo '</values>'; } > "$dir/values.xml"
}

[ "$variant" = nokey ] && exit 0
key "Software\Wow6432Node\COSS\Install\\$port" NEW_WEB_DIR "$m/coss\Web" RANDOM_PASSCODE_ENCRYPTION "$([ "$variant" = random ] && echo Y || echo N)"
[ "$variant" = random ] || [ "$variant" = noinstance ] && exit 0
[ "$variant" = encrypted ] || [ "$variant" = detached ] && echo "File Encrypt 1 Succeeded" > "$m/coss/Install/Logs/NetLibEncrypt.log"
if [ "$variant" = detached ]; then
  data="$m/coss"
else
  setup="$m/pf/Microsoft SQL Server/100/Setup Bootstrap/SQLServer2008R2/Setup.exe"
  [ "$variant" = 2014 ] && setup="$downloads/SQLEXPR2014SP1_x86_ENU.exe"
  mkdir -p "$(dirname "$setup")"
  cp -n "$sqlserver" "$setup"
  env "ProgramFiles(x86)=$m/pf" mono "$setup" /Q /ACTION=Install /INSTANCENAME="$name" > "$m/setup.out" 2>&1
  [ -n "${failing:-}" ] && printf '#!/bin/sh\nexit 1\n' > "$setup" && chmod +x "$setup"
  root=$(grep -A1 '"SQLDataRoot"' "$m"/registry/LocalMachine/software/wow6432node/microsoft/microsoft\ sql\ server/mssql*."${name,,}"/setup/values.xml | sed -n 's/^type="string">\(.*\)<\/value>/\1/p')
  data="$root\Data"
  printf 'DATABASE\t%s\t%s\t%s\nLOGIN\t%s\t%s\n' "$name" "$data\\$name.mdf" "$data\\${name}_log.ldf" "$name" "$sid" > "${data//\\//}/catalog.txt"
  if [ "$variant" = encrypted ]; then
    cp "${root//\\//}/Binn/sqlservr.exe" "${root//\\//}/Binn/secservr.exe"
    sed -i 's/sqlservr\.exe/secservr.exe/' "$m/registry/LocalMachine/system/currentcontrolset/services/mssql\$${name,,}/values.xml"
  fi
fi
data=${data//\\//}
printf 'USER\t%s\t%s\n' "$name" "$sid" > "$data/$name.mdf"
echo "log of $name" > "$data/${name}_log.ldf"
[ "$variant" = detached ] && cp "$sqlserver" "$m/coss/secservr.exe"
exit 0
