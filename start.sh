#!/usr/bin/env bash
# Starts SYTATEC as a user runs it here: ./start.sh [cn|en|fr|ge|ja|ko|PL] [options]
# No language starts Form1 (traditional Chinese). Options: --no-unit (no adapter attached), or the
# unit stand-in's --two-part, --bad-remainder, --no-ack, --reject, --bad-version (see
# stubs/unit/Unit.vb).
# It builds what is out of date, lays out the working folder (run/, or $SYTATEC_WORK), starts the
# unit stand-in there as COM5, and runs the program under Mono with the serial line's shim, on
# $DISPLAY or, without one, under Xvfb. The unit stops when the program ends.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
language=""
case "${1:-}" in cn | en | fr | ge | ja | ko | PL) language=$1; shift ;; esac
unit=yes
options=()
for option in "$@"; do
    if [ "$option" = --no-unit ]; then unit=no; else options+=("$option"); fi
done

dotnet build "$root/stubs/unit/Unit.vbproj" -nologo -v q -clp:ErrorsOnly
dotnet build "$root/src/SYTATEC.vbproj" -nologo -v q -clp:ErrorsOnly
stubs=$root/stubs/unit/bin/Debug/net48

work=${SYTATEC_WORK:-$root/run}
mkdir -p "$work"
cd "$work"
# The form's log file (one file name under Mono), created holding 0 as the installer would.
case "$language" in PL) folder=Heli_sys ;; ko) folder=ALIGN_sys ;; *) folder=MiteTor ;; esac
log="C:\\My_setting\\$folder\\log.txt"
[ -e "$log" ] || printf 0 > "$log"
cp "$root/stubs/CDM20600.exe" .
rm -f COM[0-9]*
if [ $unit = yes ]; then
    mono "$stubs/Unit.exe" "${options[@]}" &
    unit_pid=$!
    trap 'kill $unit_pid 2>/dev/null; rm -f COM[0-9]*' EXIT
    for _ in $(seq 100); do [ -e COM5 ] && break; sleep 0.1; done
fi
program=(env LD_PRELOAD="$stubs/libtiocm_shim.so" mono "$root/src/bin/Debug/net48/SYTATEC.exe" $language)
if [ -n "${DISPLAY:-}" ]; then "${program[@]}"; else xvfb-run -a "${program[@]}"; fi
