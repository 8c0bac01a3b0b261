#!/usr/bin/env bash
# Builds every part and runs all test assemblies under Mono (WinForms parts under Xvfb).
# Prints "N passed, N failed" as its last line; exits non-zero on a build error or a failed test.
set -u
cd "$(dirname "$0")/.."
# One X server for every test assembly; -noreset: a server resetting as a client leaves refuses the next one.
[ -n "${DISPLAY:-}" ] || exec xvfb-run -a -s "-screen 0 1024x768x24 -noreset" bash "$0" "$@"
dotnet build JalsaNix.sln -nologo -v q || { echo "build failed"; exit 1; }
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export MONO_IOMAP=all
passed=0; failed=0; status=0
for dll in tests/*/bin/Debug/*.Tests.dll; do
    xml="$(mktemp)"
    mono "$runner" "$dll" -noshadow -xml "$xml" || status=1
    counts=$(grep -o '<assembly [^>]*' "$xml" | awk '{ for (i = 1; i <= NF; i++) { split($i, kv, "=\""); v = kv[2] + 0;
        if (kv[1] == "passed") p += v; if (kv[1] == "failed" || kv[1] == "errors") f += v } n++ }
        END { if (n == 0) print "0 1"; else print p + 0, f + 0 }')
    passed=$((passed + ${counts% *})); failed=$((failed + ${counts#* }))
    rm -f "$xml"
done
[ "$failed" -eq 0 ] || status=1
echo "$passed passed, $failed failed"
exit $status
