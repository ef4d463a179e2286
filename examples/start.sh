#!/bin/sh
# Builds the Windows stand-in and the example, then starts the example under Mono with the folder
# given (or the current one) as drive C:. Without a DISPLAY it opens on Xvfb.
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
folder=$(realpath "${1:-.}")
gcc -shared -fPIC -O2 -o "$root/stubs/libwinstub.so" "$root/stubs/winstub.c" -ldl
dotnet build "$root/examples" -v q -nologo
run=$(mktemp -d)
ln -s "$folder" "$run/C:"
cd "$run"
set -- env LD_PRELOAD="$root/stubs/libwinstub.so" LD_LIBRARY_PATH="$root/stubs" \
    mono "$root/examples/bin/Debug/net48/ZenvaRoWinFileSystemControls.Example.exe"
if [ -z "$DISPLAY" ]; then set -- xvfb-run -a -s -noreset "$@"; fi
exec "$@"
