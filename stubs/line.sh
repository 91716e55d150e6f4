#!/usr/bin/env bash
# The serial line to the IO controller board stand-in (stubs/IOController), in place of a real
# RS-232 port: a pair of pseudo-terminals made by socat, DIR/COM<N> for the program that uses
# RS232IO (Mono opens PortName "COM<N>" in its working folder) and DIR/board<N> for the board,
# and a Mono config under which SerialPort can open a pseudo-terminal (it sets RTS, which a pty
# lacks: MonoPosixHelper's set_signal goes to libc's isatty instead).
#   stubs/line.sh N DIR [PORT0 PORT2 AN0 AN1 AN2 AN3 AN4] -- COMMAND...
# runs COMMAND with the line up; given the seven input values, the stand-in answers on it.
set -eu
n=$1 dir=$2; shift 2
inputs=()
while [ "$1" != "--" ]; do inputs+=("$1"); shift; done
shift
stubs=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$dir"
export MONO_CONFIG=$(mktemp)
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait; rm -f "$MONO_CONFIG"' EXIT
sed '/dll="MonoPosixHelper"/i <dllmap dll="MonoPosixHelper"><dllentry dll="libc.so.6" name="set_signal" target="isatty"/></dllmap>' /etc/mono/config > "$MONO_CONFIG"
socat pty,link="$dir/COM$n",raw,echo=0 pty,link="$dir/board$n",raw,echo=0 & pids+=($!)
while [ ! -e "$dir/board$n" ]; do sleep 0.1; done
if [ ${#inputs[@]} -gt 0 ]; then
  dotnet build -v q --nologo "$stubs/IOController" >/dev/null
  mono "$stubs/IOController/bin/Debug/net48/IOController.exe" "$dir/board$n" "${inputs[@]}" & pids+=($!)
fi
"$@"
