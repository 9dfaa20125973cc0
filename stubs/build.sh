#!/usr/bin/env bash
# Builds the stand-ins for the Windows DLLs and programs into stubs/bin, which the test command
# puts on LD_LIBRARY_PATH and PATH: libshlwapi.so, libmpr.so, libshell32.so, and the Control
# Panel program under each name a_ControlePanel starts.
set -eu
cd "$(dirname "$0")"
mkdir -p bin
for lib in shlwapi mpr; do
    gcc -shared -fPIC -O2 -Wall -o "bin/lib$lib.so" "$lib.c"
done
gcc -shared -fPIC -O2 -Wall -o bin/libshell32.so shell32.c -l:libgdiplus.so.0
dotnet build control -nologo -v q -o control/out
mkbundle --simple --machine-config /etc/mono/4.5/machine.config --config /etc/mono/config \
    -o bin/control-panel control/out/ControlPanel.exe >/dev/null
for name in control.exe intl.cpl timedate.cpl joy.cpl hdwwiz.cpl inetcpl.cpl desk.cpl main.cpl \
            ncpa.cpl appwiz.cpl powercfg.cpl mmsys.cpl sysdm.cpl telephon.cpl; do
    ln -sf control-panel "bin/$name"
done
