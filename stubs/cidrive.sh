#!/bin/sh
# Stand-in for a Windows drive: mounts cidrive.py (case-insensitive mirror of BACKING) at MOUNTPOINT,
# or unmounts it.   cidrive.sh mount BACKING MOUNTPOINT  |  cidrive.sh umount MOUNTPOINT
here=$(cd "$(dirname "$0")" && pwd)
case "$1" in
mount)
    mkdir -p "$2" "$3"
    /usr/bin/python3 "$here/cidrive.py" "$2" "$3" >/dev/null 2>&1 &
    for i in $(seq 50); do mountpoint -q "$3" && exit 0; sleep 0.1; done
    echo "cidrive: $3 not mounted" >&2; exit 1 ;;
umount)
    fusermount3 -u "$2" 2>/dev/null || fusermount -u "$2" 2>/dev/null || umount "$2" ;;
*)
    echo "usage: $0 mount BACKING MOUNTPOINT | umount MOUNTPOINT" >&2; exit 2 ;;
esac
