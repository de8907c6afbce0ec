#!/bin/bash
# Stand-in for the machine's serial devices, with private copies of the files that the setup page
# writes: runs a command in a mount namespace of its own, where
# - /dev/ttyUSB0, /dev/ttyUSB1 and /dev/ttyUSB100 are socat pseudo-terminal pairs, whose other ends
#   are /dev/ttyUSB<n>.peer, and modemctl.c is preloaded to answer the modem-control ioctls;
# - /etc is an overlay, so /etc/timezone, /etc/localtime (a file here, not the link into
#   /usr/share/zoneinfo) and /etc/NetworkManager/system-connections are written there only;
# - a display is up (xvfb-run).
set -e
if [ "$SYVONIA_PRIVATE" != 1 ]; then
  exec env SYVONIA_PRIVATE=1 unshare -m --propagation private "$0" "$@"
fi
here=$(cd "$(dirname "$0")" && pwd)
t=$(mktemp -d)
mount -t tmpfs tmpfs "$t"
mkdir "$t/pts" "$t/shm"
mount --bind /dev/pts "$t/pts"
mount --bind /dev/shm "$t/shm"
for d in etc dev; do
  mkdir "$t/$d" "$t/$d.work"
  mount -t overlay overlay -o "lowerdir=/$d,upperdir=$t/$d,workdir=$t/$d.work" "/$d"
done
mount --move "$t/pts" /dev/pts
mount --move "$t/shm" /dev/shm
if [ -L /etc/localtime ]; then cp --remove-destination "$(readlink -f /etc/localtime)" /etc/localtime; fi
mkdir -p /etc/NetworkManager/system-connections
gcc -shared -fPIC -o "$t/modemctl.so" "$here/modemctl.c" -ldl
trap 'kill $(jobs -p) 2>/dev/null' EXIT
for n in 0 1 100; do
  socat pty,raw,echo=0,link=/dev/ttyUSB$n pty,raw,echo=0,link=/dev/ttyUSB$n.peer &
done
for n in 0 1 100; do
  while [ ! -e /dev/ttyUSB$n.peer ]; do sleep 0.1; done
done
LD_PRELOAD="$t/modemctl.so" xvfb-run -a "$@"
