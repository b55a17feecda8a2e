#!/bin/bash
# Stand-in for the USB recorder device (the one-line "Monolinha USB"): runs the given program with
# the stand-in GravadorUsb on a pseudo-terminal pair made by socat. The program runs in a private
# mount namespace where a copy of /sys/class/tty lists the stand-in port (ttyUSB9/device/tty is what
# .NET's SerialPort.GetPortNames checks) and the pty is bind-mounted at /dev/ttyUSB9 (on an overlay
# of /dev, so nothing changes outside). Run as root.
#
#   stubs/gravador-usb/iniciar.sh dotnet run --project 002_SolreVex/src
#
# Environment: GRAVADOR_DIR   work folder (default: a new /tmp/gravador-usb.*, removed on exit)
#              GRAVADOR_SERIAL serial number the device reports (default GRV00001)
#              GRAVADOR_PORTA  port name in /dev (default ttyUSB9)
#
# The device answers V (OK), S (serial) and T (line voltage). Commands, one a line, on the pipe
# $GRAVADOR_DIR/comandos, e.g.  echo 'dtmf 1234' > "$GRAVADOR_DIR/comandos"
#   ring            ring (FF 03)
#   dtmf 1234       one DTMF packet a digit (FF 02 00 digit)
#   fsk 11987654321 caller ID: today's MMddHHmm and the number (11 digits if the third is 9, else 10)
#   audio 3         3 seconds (default 1) of a 400 Hz tone, 8-bit 8000 Hz, 800 bytes every 100 ms
#   stop            end of call (FF 04 inUse semUso pin)
#   cabo            cable unplugged (FF 08 inUse semUso pin)
#   mudo, responde  stop answering V, S and T (the device is gone), and answer again
# Commands run in order: a command sent during "audio" waits for it. The stand-in logs to
# $GRAVADOR_DIR/gravador-usb.log.
set -euo pipefail

[ $# -gt 0 ] || { echo "uso: $0 programa [argumentos...]" >&2; exit 2; }
[ "$(id -u)" = 0 ] || { echo "iniciar.sh: precisa de root (unshare -m, mount)" >&2; exit 2; }

AQUI=$(cd "$(dirname "$0")" && pwd)
PORTA=${GRAVADOR_PORTA:-ttyUSB9}
SERIAL=${GRAVADOR_SERIAL:-GRV00001}
if [ -n "${GRAVADOR_DIR:-}" ]; then
    mkdir -p "$GRAVADOR_DIR"
    DIR=$(cd "$GRAVADOR_DIR" && pwd)
    APAGAR=
else
    DIR=$(mktemp -d /tmp/gravador-usb.XXXXXX)
    APAGAR=1
fi

DLL=$AQUI/bin/Debug/net10.0/GravadorUsb.dll
if [ ! -f "$DLL" ] || [ -n "$(find "$AQUI" -maxdepth 1 -newer "$DLL" \( -name '*.vb' -o -name '*.vbproj' \))" ]; then
    SAIDA=$(dotnet build "$AQUI/GravadorUsb.vbproj" -nologo -v q 2>&1) || { echo "$SAIDA" >&2; exit 1; }
fi

SOCAT= GRAVADOR= PROGRAMA=
finalize() {
    for PID in $GRAVADOR $SOCAT; do kill "$PID" 2>/dev/null || true; done
    wait 2>/dev/null || true
    if [ -n "$APAGAR" ]; then rm -rf "$DIR"; else rm -f "$DIR/comandos"; rmdir "$DIR/ns" 2>/dev/null || true; fi
}
trap finalize EXIT

rm -f "$DIR/comandos" "$DIR/dispositivo" "$DIR/porta"
mkfifo "$DIR/comandos"
socat -d -d pty,raw,echo=0,link="$DIR/dispositivo" pty,raw,echo=0,link="$DIR/porta" 2>"$DIR/socat.log" &
SOCAT=$!
for _ in $(seq 50); do [ -e "$DIR/porta" ] && [ -e "$DIR/dispositivo" ] && break; sleep 0.1; done

dotnet "$DLL" "$DIR/dispositivo" "$DIR/comandos" "$SERIAL" >"$DIR/gravador-usb.log" 2>&1 &
GRAVADOR=$!
for _ in $(seq 100); do grep -q '^pronto' "$DIR/gravador-usb.log" && break; sleep 0.1; done
grep -q '^pronto' "$DIR/gravador-usb.log" || { cat "$DIR/gravador-usb.log" >&2; exit 1; }

echo "gravador-usb: /dev/$PORTA, serial $SERIAL, comandos em $DIR/comandos" >&2

# Inside the namespace: a tmpfs holds the copy of /sys/class/tty and the overlay's layers; the
# submounts of /dev (pts, shm, ...) are bound again on top of the overlay.
export DIR PORTA
unshare -m --propagation private -- bash -c '
    set -e
    NS=$DIR/ns
    mkdir -p "$NS"
    mount -t tmpfs gravador-usb "$NS"
    mkdir -p "$NS/tty" "$NS/dev" "$NS/sup" "$NS/trab"
    cp -a /sys/class/tty/. "$NS/tty/"
    mkdir -p "$NS/tty/$PORTA/device/tty"
    mount --bind "$NS/tty" /sys/class/tty
    mount --rbind /dev "$NS/dev"
    SUBS=$(for S in /dev/*/; do mountpoint -q "$S" && basename "$S"; done || true)
    mount -t overlay gravador-usb -o lowerdir=/dev,upperdir="$NS/sup",workdir="$NS/trab" /dev
    for S in $SUBS; do mount --rbind "$NS/dev/$S" "/dev/$S"; done
    touch "/dev/$PORTA"
    mount --bind "$(readlink -f "$DIR/porta")" "/dev/$PORTA"
    exec "$@"' iniciar "$@" <&0 &
PROGRAMA=$!
trap 'kill -TERM "$PROGRAMA" 2>/dev/null || true' TERM INT HUP

set +e
wait "$PROGRAMA"; STATUS=$?
while kill -0 "$PROGRAMA" 2>/dev/null; do wait "$PROGRAMA"; STATUS=$?; done
exit $STATUS
