#!/usr/bin/env bash
# Builds the solution and runs the xunit tests under Mono and Xvfb, one test at a time.
# Prints "N passed, N failed" and exits non-zero when a test failed or none ran.
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build Collezioni.slnx -nologo -v q || exit 1
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
results=tests/bin/results.xml
export MONO_IOMAP=all MONO_HELP_VIEWER="$PWD/stubs/help-viewer"
xvfb-run -a -s "-screen 0 1920x1080x24" mono "$runner" tests/bin/Debug/net48/Collezioni.Tests.dll \
  -parallel none -noshadow -noappdomain -xml "$results" "$@"
passed=$(sed -n 's/.*<assembly [^>]*passed="\([0-9]*\)".*/\1/p' "$results" | head -1)
failed=$(sed -n 's/.*<assembly [^>]*failed="\([0-9]*\)".*/\1/p' "$results" | head -1)
echo "${passed:-0} passed, ${failed:-0} failed"
[ "${failed:-1}" = 0 ] && [ "${passed:-0}" -gt 0 ]
