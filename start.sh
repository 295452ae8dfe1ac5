#!/usr/bin/env bash
# Builds if needed, registers the driver, starts the mount stand-in on 127.0.0.1:7777 and opens
# the test client, under xvfb-run where there is no screen. The mount stand-in stops when the
# client closes.
set -e
cd "$(dirname "$0")"
out=bin/Debug/net48
dotnet build ASCOMAPMini.slnx -nologo -v q
mono stubs/regasm/$out/regasm.exe 002_ASCOMAPMini/src/$out/ASCOMAPMiniv2.dll
mono stubs/Mount/$out/Mount.exe 7777 &
trap "kill $!" EXIT
if [ -z "${DISPLAY:-}" ]; then xvfb=(xvfb-run -a); else xvfb=(); fi
"${xvfb[@]}" mono 002_ASCOMAPMini/src/$out/ASCOMAPMini.exe
