#!/usr/bin/env bash
# Builds everything (installing what is missing) and runs all tests under Xvfb, on a new, empty
# user profile (registry and documents folder), with the stand-ins of stubs/ in place:
# COREDLL_POWER_FILE is the file that wakes the device, BROWSER_LOG what the browser got.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
bash "$here/build.sh"

console=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/nunit.consolerunner/3.16.3/tools/nunit3-console.exe)
tests="$here/tests/JalmetraCryptoCard.Tests/bin/Debug/net48/JalmetraCryptoCard.Tests.dll"
profile=$(mktemp -d)
trap 'rm -rf "$profile"' EXIT

rc=0
HOME="$profile" MONO_IOMAP=all COREDLL_POWER_FILE="$profile/power-on" \
  BROWSER_LOG="$profile/browser.log" PATH="$here/stubs/browser:$PATH" \
  timeout 1200 xvfb-run -a -s "-screen 0 1024x768x24" \
  mono "$console" "$tests" --work="$profile" --noheader --inprocess || rc=$?

# One plain closing line: "N passed, N failed".
if [ -f "$profile/TestResult.xml" ]; then
  passed=$(grep -o '<test-run [^>]*' "$profile/TestResult.xml" | grep -o ' passed="[0-9]*"' | grep -o '[0-9]*')
  failed=$(grep -o '<test-run [^>]*' "$profile/TestResult.xml" | grep -o ' failed="[0-9]*"' | grep -o '[0-9]*')
  echo "$passed passed, $failed failed"
fi
exit $rc
