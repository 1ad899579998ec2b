#!/usr/bin/env bash
# Builds everything in LMU.sln and runs every test assembly under tests/ with xunit's console
# runner under mono and Xvfb, each in its own process. Ends with the line "N passed, N failed".
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build LMU.sln -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed"; exit 1; }
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
assemblies=$(ls tests/*/bin/Debug/net48/*.Tests.dll)
log=$(mktemp)
rc=0
# One process per assembly: WinForms and named mutexes under Mono are shared by the whole process.
for assembly in $assemblies; do
	timeout 900 xvfb-run -a mono "$runner" "$assembly" -noshadow -parallel none 2>&1 | tee -a "$log"
	[ "${PIPESTATUS[0]}" -eq 0 ] || rc=1
done
read total failed errors skipped < <(sed -n 's/.*Total: *\([0-9]*\), Errors: *\([0-9]*\), Failed: *\([0-9]*\), Skipped: *\([0-9]*\).*/\1 \3 \2 \4/p' "$log" | awk '{ t += $1; f += $2; e += $3; s += $4 } END { print t+0, f+0, e+0, s+0 }')
rm -f "$log"
passed=$((total - failed - skipped))
failed=$((failed + errors))
if [ "$rc" -ne 0 ] && [ "$failed" -eq 0 ]; then failed=1; fi
echo "$passed passed, $failed failed"
[ "$rc" -eq 0 ] && [ "$failed" -eq 0 ]
