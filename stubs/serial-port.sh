#!/usr/bin/env bash
# Stand-in for the serial device that the point-of-sale setup reads: not part of the program.
# Makes a socat pty pair, one end linked as the port the program opens (default /dev/ttyS10, so
# Mono's SerialPort.GetPortNames lists it), the other end where the frames are read. Mono's
# SerialPort.Open fails on a pty when it sets the modem lines, so it also writes a copy of Mono's
# config in which MonoPosixHelper's set_signal is a harmless libc call and its other serial
# functions stay as they are. Prints the reading end and the MONO_CONFIG to use, as shell lines:
#   eval "$(bash stubs/serial-port.sh [/dev/ttySn])"   then   cat "$SERIAL_READ"
set -eu
port=${1:-/dev/ttyS10}
dir=${TMPDIR:-/tmp}/rm5800-serial
read_end=$dir/$(basename "$port").read
mkdir -p "$dir"

entries='<dllentry dll="libc.so.6" name="set_signal" target="getpid"/>'
for f in open_serial close_serial read_serial write_serial poll_serial set_attributes \
    get_bytes_in_buffer discard_buffer get_signals breakprop is_baud_rate_legal; do
    entries="$entries<dllentry dll=\"libMonoPosixHelper.so\" name=\"$f\" target=\"$f\"/>"
done
sed "s#<dllmap dll=\"MonoPosixHelper\" \(.*\) />#<dllmap dll=\"MonoPosixHelper\" \1>$entries</dllmap>#" \
    /etc/mono/config > "$dir/mono-config"

# One pair a port: started once, kept while the port is opened and closed again.
if ! pgrep -f "link=$port,raw" > /dev/null; then
    setsid socat "pty,link=$port,raw,echo=0" "pty,link=$read_end,raw,echo=0" < /dev/null > /dev/null 2>&1 &
    for _ in $(seq 50); do [ -e "$port" ] && [ -e "$read_end" ] && break; sleep 0.1; done
fi
echo "export SERIAL_READ=$read_end"
echo "export MONO_CONFIG=$dir/mono-config"
