#!/bin/sh
# Builds both programs and the tests, then runs the tests under Xvfb from a pack folder on the
# case-insensitive drive, with the stand-ins of stubs/ on PATH. Prints "N passed, N failed".
set -e
here=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$here/tests/Tests.vbproj" -nologo -v q
out=$here/tests/bin/Debug/net48
work=$(mktemp -d)
"$here/stubs/cidrive.sh" mount "$work/backing" "$work/drive"
trap '"$here/stubs/cidrive.sh" umount "$work/drive"; rm -rf "$work"' EXIT
pack=$work/drive/pack
mkdir -p "$pack/update" "$pack/Other" "$work/registry"
cp -r "$out/." "$pack/"
cp ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/* "$pack/"
cp "$here/001_RollupCreator/src/bin/Debug/net48/libkernel32.so" "$pack/"
cp "$pack/RollupCreator.exe" "$pack/libkernel32.so" "$pack/update/"
cp "$here/stubs/update.exe" "$pack/update/"
cp "$here/stubs/7z.exe" "$pack/Other/"
cp -r "$here/stubs/registry/." "$work/registry/"
export PATH="$here/stubs:$PATH" MONO_IOMAP=all MONO_REGISTRY_PATH="$work/registry"
set +e
cd "$pack"
xvfb-run -a mono "$pack/xunit.console.exe" "$pack/Tests.dll" -noappdomain -parallel none -xml "$work/result.xml" "$@"
rc=$?; cd /
python3 - "$work/result.xml" <<'PY'
import sys, xml.etree.ElementTree as E
try:
    a = E.parse(sys.argv[1]).getroot().find('assembly')
    print('%s passed, %s failed' % (a.get('passed'), int(a.get('failed')) + int(a.get('errors', 0))))
except Exception as e:
    print('0 passed, 1 failed')
PY
exit $rc
