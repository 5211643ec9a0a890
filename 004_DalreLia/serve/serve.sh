#!/bin/bash
# Serves the token pages (004_DalreLia/src/Frames/*.aspx) on http://127.0.0.1:PORT/Frames/ with Mono's ASP.NET.
# Build the wrappers first (dotnet build DalreLia.slnx); their dlls are copied into 004_DalreLia/src/bin/ (not in git).
# Usage: bash 004_DalreLia/serve/serve.sh [PORT]     (default 8090; stops with Ctrl-C)
set -e
here="$(cd "$(dirname "$0")" && pwd)"
root="$here/../src"
repo="$here/../.."
mkdir -p "$root/bin"
for lib in 001_FenrerixWrappersMiteNo 002_IxdeVoWrappersCardConnectApiCard; do cp "$repo/$lib"/src/bin/Debug/net48/*.dll "$root/bin/"; done
# Debian 12's xsp4 (mono-xsp4 4.2) stops at start on mono 6.8, so FramesHost plays its part (see FramesHost.cs).
mcs -nologo -out:"$root/bin/FramesHost.exe" -r:System.Web "$here/FramesHost.cs"
exec mono "$root/bin/FramesHost.exe" 127.0.0.1 "${1:-8090}" "$root"
