#!/usr/bin/env bash
# Builds Lordavio and starts it, or runs every test, in the working folder run/, with the
# stand-ins of stubs/ going: a socat cable whose program end is /dev/ttyUSB0, the instrument
# stand-in at its other end, and the Windows tools that Firmware_Update starts.
#   ./run.sh                            starts the program (under Xvfb when no display is set)
#   ./run.sh test [dotnet test options] builds and runs every test
#   INSTRUMENT_DATA=<file> ./run.sh     loads the instrument stand-in's memory from another file
set -u
top=$(cd "$(dirname "$0")" && pwd)
run=$top/run
export LANG=C.UTF-8
cd "$top"
for project in src/Lordavio.vbproj stubs/Instrument/Instrument.vbproj tests/Lordavio.Tests.vbproj; do
  [ "$project" = tests/Lordavio.Tests.vbproj ] && [ "${1:-}" != test ] && continue
  timeout 600 dotnet build "$project" -nologo -v q || exit 1
done

# The program names its tools bin\unzip.exe, CMD.EXE and BIN\CLRFU.EXE. Mono's Shell runs
# bin\unzip.exe as bin/unzip.exe, but only when a file of the literal name is executable too.
mkdir -p "$run"
ln -sfn "$top/stubs/BIN" "$run/BIN"
ln -sfn "$top/stubs/bin" "$run/bin"
ln -sf "$top/stubs/bin/unzip.exe" "$run/bin\\unzip.exe"
export PATH="$top/stubs/cmd:$PATH"

rm -f "$run/instrument-port"
socat pty,raw,echo=0,link=/dev/ttyUSB0 pty,raw,echo=0,link="$run/instrument-port" &
cable=$!
for i in $(seq 50); do [ -e "$run/instrument-port" ] && break; sleep 0.1; done
# Mono reads $HOME/.mono/config, which lets SerialPort open a pseudo-terminal.
HOME=$top/stubs/home mono stubs/Instrument/bin/Debug/net48/Instrument.exe "$run/instrument-port" \
  "${INSTRUMENT_DATA:-$top/stubs/Instrument/sample_records.csv}" > "$run/instrument.log" 2>&1 &
instrument=$!
trap 'kill $instrument $cable 2>/dev/null' EXIT

cd "$run"
# About one Mono start in 30 fails with "Could not open display"; one more try then.
if [ "${1:-}" = test ]; then
  for try in 1 2; do
    DOTNET_CLI_HOME=$HOME NUGET_PACKAGES=${NUGET_PACKAGES:-$HOME/.nuget/packages} HOME=$top/stubs/home \
      timeout 1200 xvfb-run -a -s "-screen 0 1280x1024x24" dotnet test "$top/tests/Lordavio.Tests.vbproj" --no-build "${@:2}" 2>&1 | tee "$run/test.log"
    status=${PIPESTATUS[0]}
    grep -q "Could not open display" "$run/test.log" || break
  done
  exit "$status"
elif [ -n "${DISPLAY:-}" ]; then
  HOME=$top/stubs/home mono "$top/src/bin/Debug/net48/Lordavio.exe"
else
  for try in 1 2; do
    HOME=$top/stubs/home xvfb-run -a -s "-screen 0 1280x1024x24" mono "$top/src/bin/Debug/net48/Lordavio.exe" 2> "$run/errors.log" && break
    grep -q "Could not open display" "$run/errors.log" || { cat "$run/errors.log" >&2; break; }
  done
fi
