#!/usr/bin/env bash
# Installs what Mono needs, builds everything into out/ with the stand-ins in place, and runs the
# tests under Xvfb. Usage: ./build.sh [--no-tests]
set -euo pipefail
cd "$(dirname "$0")"

packages="mono-runtime mono-devel libmono-system-windows-forms4.0-cil libgdiplus xvfb xauth
  fonts-liberation libtiff-tools cups ghostscript gcc"
missing=""
for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi

out="$PWD/out"
mkdir -p "$out"
build() { dotnet build "$1" -c Release -o "$out" -nologo -v quiet; }
build Cmd200/src/Cmd200.vbproj
build example/Example.vbproj
build stubs/PresentationCore/PresentationCore.vbproj
build stubs/PresentationFramework/PresentationFramework.vbproj
gcc -O2 -Wall -shared -fPIC -o "$out/libgdistub.so" stubs/gdi32/gdi32.c -L/usr/lib -lgdiplus
cp TiffDLL200/src/TiffDLL200.dll.config "$out/"
build tests/Tests.vbproj

[ "${1:-}" = "--no-tests" ] && exit 0
stubs/printer/printer.sh
packages_dir=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages_dir/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
status=0
xvfb-run -a mono "$runner" "$out/Tests.dll" -parallel none -noshadow -xml "$out/results.xml" || status=$?
counts=$(grep -o '<assembly [^>]*' "$out/results.xml" | head -1)
echo "$(echo "$counts" | sed -n 's/.* passed="\([0-9]*\)".*/\1/p') passed, $(echo "$counts" | sed -n 's/.* failed="\([0-9]*\)".*/\1/p') failed"
exit $status
