#!/bin/sh
# Starts one of the two programs from a pack folder, with the Windows stand-ins of stubs/ in place:
#   ./start.sh updatepack PACK [XP-SOURCE]     ./start.sh rollupcreator PACK [/rollup-quiet]
# PACK should lie on the case-insensitive drive (stubs/cidrive.sh). Build first (README).
here=$(cd "$(dirname "$0")" && pwd)
prog=$1; pack=$(cd "$2" && pwd) || exit 2; shift 2
rc=$here/001_RollupCreator/src/bin/Debug/net48
up=$here/002_Updatepack/src/bin/Debug/net48
mkdir -p "$pack/update" "$pack/Other"
cp "$rc/RollupCreator.exe" "$rc/libkernel32.so" "$pack/update/"
cp "$here/stubs/update.exe" "$pack/update/update.exe"
cp "$here/stubs/7z.exe" "$pack/Other/7z.exe"
cp "$up/Updatepack.exe" "$up/libkernel32.so" "$pack/"
reg=$(mktemp -d); cp -r "$here/stubs/registry/." "$reg/"
export PATH="$here/stubs:$PATH" MONO_IOMAP=all MONO_REGISTRY_PATH="$reg"
case "$prog" in
rollupcreator) cd "$pack/update" && set -- mono "$pack/update/RollupCreator.exe" "$@" ;;
updatepack) cd "$pack" && set -- mono "$pack/Updatepack.exe" "$@" ;;
*) echo "usage: $0 updatepack|rollupcreator PACK [ARGS]" >&2; exit 2 ;;
esac
if [ -z "$DISPLAY" ]; then xvfb-run -a "$@"; else "$@"; fi
