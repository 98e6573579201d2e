#!/usr/bin/env bash
# Builds the native Windows API stand-in, the Mono config that maps kernel32.dll and user32.dll
# to it, and every project of the solution (program, watchdog service, stand-ins, tests).
set -euo pipefail
cd "$(dirname "$0")/.."
mkdir -p stubs/bin
gcc -shared -fPIC -O2 -Wall -o stubs/bin/libwinapi.so stubs/winapi.c
lib="$PWD/stubs/bin/libwinapi.so"
entries=""
for f in GetSystemTimes GetTickCount GlobalMemoryStatusEx GetVolumeInformation GetVolumeInformationA GetVolumeInformationW; do
  entries="$entries\t\t<dllentry dll=\"$lib\" name=\"$f\" target=\"$f\"/>\n"
done
sed -e "s|<dllmap dll=\"i:kernel32.dll\">|&\n$entries|" \
    -e "s|</configuration>|\t<dllmap dll=\"i:user32.dll\" target=\"$lib\" os=\"!windows\"/>\n&|" \
    /etc/mono/config > stubs/bin/mono.config
dotnet build LannoRen.slnx -nologo -v q
chmod +x stubs/bin/sc.exe
