#!/usr/bin/env bash
# Builds every part, stand-in and test project, then runs all the tests under Mono and Xvfb.
# Ends with the line "N passed, N failed"; exits non-zero on a build error or a failed test.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build All.slnx -nologo -v q || exit 1
runner=$(dirname ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
rm -rf TestResults && mkdir TestResults
rc=0
# The runner runs from each test folder, in the process's own domain: unloading a test domain
# under Mono now and then hangs in the aborted timer thread.
for dll in */tests/bin/Debug/net48/*.Tests.dll; do
  name=$(basename "$dll" .dll)
  cp "$runner"/* "$(dirname "$dll")"/
  timeout 1800 xvfb-run -a mono "$(dirname "$dll")/xunit.console.exe" "$dll" -noshadow -appdomains denied -xml "TestResults/$name.xml" || rc=1
done
passed=0; failed=0
for x in TestResults/*.xml; do
  p=$(grep -o '<assembly [^>]*' "$x" | grep -o ' passed="[0-9]*"' | grep -o '[0-9]*') || p=0
  f=$(grep -o '<assembly [^>]*' "$x" | grep -o ' failed="[0-9]*"' | grep -o '[0-9]*') || f=0
  passed=$((passed + p)); failed=$((failed + f))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ $rc -eq 0 ]
