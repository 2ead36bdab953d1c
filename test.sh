#!/usr/bin/env bash
# Builds the program, the stand-ins and the tests, then runs the tests one at a time under Mono
# on a virtual X display, against the engine starter stand-in on pseudo-terminals. Arguments go
# to the xunit console runner (e.g. -method NAME).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/WindowsApplication1.Tests.vbproj -nologo -v quiet
source stubs/pty-mono-config.sh
out=$(mktemp)
trap 'rm -f "$PTY_MONO_CONFIG" "$out"' EXIT
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: *//')
export MONO_IOMAP=all
status=0
xvfb-run -a -s "-screen 0 1280x1024x24" mono --debug --config "$PTY_MONO_CONFIG" \
  "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  tests/bin/Debug/net48/WindowsApplication1.Tests.dll -parallel none -noshadow "$@" | tee "$out" || status=$?
# The closing line in the plain form: N passed, N failed.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$out" |
  awk '{ print "tests: " ($1 - $2 - $3 - $4) " passed, " ($2 + $3) " failed" }'
exit $status
