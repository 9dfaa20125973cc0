#!/usr/bin/env bash
# The README's test command: builds the stand-ins of stubs/, FileTools and its tests, then runs
# them under Mono and Xvfb in a Japanese locale, with "\" in paths mapped by MONO_IOMAP.
set -u
cd "$(dirname "$0")/.."
bash stubs/build.sh >/dev/null || exit 1
export PATH="$PWD/stubs/bin:$PATH" LD_LIBRARY_PATH="$PWD/stubs/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export CONTROL_PANEL_LOG=$(mktemp)
export LANG=ja_JP.UTF-8 MONO_IOMAP=all DOTNET_CLI_UI_LANGUAGE=en VSLANG=1033 DOTNET_NOLOGO=1 DOTNET_CLI_TELEMETRY_OPTOUT=1
log=$(mktemp)
xvfb-run -a -s "-screen 0 1280x1024x24" dotnet test tests 2>&1 | grep -v "warning BC" | tee "$log"
rc=${PIPESTATUS[0]}
# a plain closing line: N passed, N failed
sed -n 's/.*Failed: *\([0-9]*\), *Passed: *\([0-9]*\).*/\2 passed, \1 failed/p' "$log" | tail -1
rm -f "$log" "$CONTROL_PANEL_LOG"
exit "$rc"
