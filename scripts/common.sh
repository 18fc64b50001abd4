#!/usr/bin/env bash
# Shared by start.sh and test.sh: builds, lays out a run folder as the program expects it
# (NOTES: Mono maps c:\pridenor\... to <cwd>/c:/pridenor/... under MONO_IOMAP=all), and starts
# the stand-ins. Source it; call build, prepare_run DIR, start_standins DIR, stop_standins.
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
PIDS=()

build() {
  for p in stubs/Sniffer stubs/Tools stubs/QoEServer src "$@"; do
    dotnet build "$ROOT/$p" -nologo -v q -clp:ErrorsOnly || return 1
  done
}

prepare_run() {
  local run=$1 tools=$ROOT/stubs/Tools/bin/Debug/net48/Tools.exe
  mkdir -p "$run"
  for d in bin Cargar Guardar WG wg Terminada "Descargas en Progreso" "Descargas Completadas" \
           Log LogPridenor SNMP POST POSTLOG; do mkdir -p "$run/c:/pridenor/$d"; done
  ln -sf /usr/bin/curl "$run/c:/pridenor/bin/curl.exe"
  for t in dig fping sendkey; do rm -f "$run/c:/pridenor/bin/$t.exe"; cp "$tools" "$run/c:/pridenor/bin/$t.exe"; done
  rm -f "$run/CMD.exe" && cp "$tools" "$run/CMD.exe" && chmod +x "$run/CMD.exe"
  # Process.Start looks the literal Windows name up on PATH before running the mapped file.
  # Mono then runs a managed .exe from that literal name: it must be the stand-in itself.
  ln -sf /usr/bin/curl "$run/c:\pridenor\bin\curl.exe"
  for n in 'c:\pridenor\bin\dig.exe' 'c:\pridenor\\bin\fping.exe' 'c:\pridenor\bin\sendkey.exe'; do
    rm -f "$run/$n" && cp "$tools" "$run/$n" && chmod +x "$run/$n"
  done
  mkdir -p "$run/qoe" "$run/ftp"
  cp "$ROOT/stubs/QoEServer/default.ini" "$run/qoe/default.ini"
  head -c 1000000 /dev/urandom > "$run/ftp/qoe.bin"
}

wait_port() {
  for _ in $(seq 1 100); do (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 0.1; done
  echo "port $1 did not open" >&2; return 1
}

start_standins() {
  local run=$1
  if [ -z "${DISPLAY:-}" ]; then
    Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 & PIDS+=($!)
    export DISPLAY=:99
  fi
  mono "$ROOT/stubs/QoEServer/bin/Debug/net48/QoEServer.exe" "$run/qoe" >"$run/qoe.log" 2>&1 & PIDS+=($!)
  /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -d "$run/ftp" -u pridenor -P pridenor >"$run/ftp.log" 2>&1 & PIDS+=($!)
  /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 >"$run/smtp.log" 2>&1 & PIDS+=($!)
  wait_port 8880 && wait_port 2121 && wait_port 2525
}

stop_standins() {
  for p in "${PIDS[@]}"; do kill "$p" 2>/dev/null; done
  wait 2>/dev/null
}

export LANG=es_CL.UTF-8 MONO_IOMAP=all
