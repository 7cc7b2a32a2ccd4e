#!/usr/bin/env bash
# Builds the solution and runs the xunit tests under Mono and Xvfb, one test at a time (each in its
# own process, stopped after 120 s). Prints "N passed, N failed"; exits non-zero when a test failed
# or none ran. Arguments: test names (Class.Method) to run only those.
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build Collezioni.slnx -nologo -v q || exit 1
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export MONO_IOMAP=all MONO_HELP_VIEWER="$PWD/stubs/help-viewer"
if [ $# -gt 0 ]; then tests="$*"; else
  tests=$(for f in tests/*Test.vb; do
    class=$(sed -n 's/^Public Class \([A-Za-z]*\).*/\1/p' "$f" | head -1)
    awk -v c="$class" '/<(Fact|Theory)/ {t=1} t && /Public Sub/ {sub(/.*Public Sub /, ""); sub(/\(.*/, ""); print c "." $0; t=0}' "$f"
  done)
fi
passed=0 failed=0
for t in $tests; do
  results=tests/bin/results.xml; rm -f "$results"
  # A window manager makes the screens active windows, as on a desktop (SendKeys needs one).
  timeout 120 xvfb-run -a -s "-screen 0 1920x1080x24" sh -c 'matchbox-window-manager -use_titlebar no >/dev/null 2>&1 & exec "$@"' sh \
    mono "$runner" tests/bin/Debug/net48/Collezioni.Tests.dll -method "Collezioni.Tests.$t" -noshadow -noappdomain -nologo -xml "$results" \
    2>&1 | grep -v -e 'Discover\|Starting:\|Finished:\|TEST EXECUTION SUMMARY\|  Total: [0-9]*, Errors\|X locale\|X connection\|XIO\|after [0-9]* requests'
  p=$(sed -n 's/.*<assembly [^>]*passed="\([0-9]*\)".*/\1/p' "$results" 2>/dev/null | head -1)
  f=$(sed -n 's/.*<assembly [^>]*failed="\([0-9]*\)".*/\1/p' "$results" 2>/dev/null | head -1)
  if [ -z "$p" ]; then echo "    $t [FAIL] did not finish"; f=1; p=0; fi
  passed=$((passed + p)); failed=$((failed + f))
done
echo "$passed passed, $failed failed"
[ "$failed" = 0 ] && [ "$passed" -gt 0 ]
