#!/usr/bin/env bash
# Starts Pridenor against the stand-ins in run/ (README: Start).
source "$(dirname "$0")/scripts/common.sh"
build || exit 1
RUN=$ROOT/run
prepare_run "$RUN"
start_standins "$RUN" || { stop_standins; exit 1; }
trap stop_standins EXIT
cd "$RUN" && PATH=$RUN:$PATH mono "$ROOT/src/bin/Debug/net48/Pridenor.exe" http://127.0.0.1:8880
