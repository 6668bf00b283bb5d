#!/usr/bin/env bash
# Starts the program the way its users run it, with the stand-ins of stubs/ in place of the
# handheld and the outside services:
#   - the user profile (settings, documents folder, home folder) is $CRYPTOCARD_PROFILE,
#     by default .profile/ in this checkout: delete it to start over with the first-run setup;
#   - the update service answers on 127.0.0.1:8089, and http_proxy points the program at it;
#   - links go to the browser stand-in, which writes each URL to $BROWSER_LOG;
#   - touching $COREDLL_POWER_FILE makes the device report that it woke up;
#   - without a display, the program runs on Xvfb :99 (screenshot: DISPLAY=:99 import -window root shot.png).
# Arguments are handed to the program (one card file path opens that card).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
bash "$here/build.sh"

export CRYPTOCARD_PROFILE="${CRYPTOCARD_PROFILE:-$here/.profile}"
mkdir -p "$CRYPTOCARD_PROFILE"
export HOME="$CRYPTOCARD_PROFILE"
export BROWSER_LOG="${BROWSER_LOG:-$CRYPTOCARD_PROFILE/browser.log}"
export COREDLL_POWER_FILE="${COREDLL_POWER_FILE:-$CRYPTOCARD_PROFILE/power-on}"
export PATH="$here/stubs/browser:$PATH"
export MONO_IOMAP=all
export http_proxy=http://127.0.0.1:8089/

pids=()
trap 'kill "${pids[@]}" 2>/dev/null || true' EXIT
mono "$here/stubs/UpdateService/bin/Debug/net48/UpdateService.exe" 8089 &
pids+=($!)
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 &
  pids+=($!)
  export DISPLAY=:99
  sleep 1
fi

mono "$here/src/bin/Debug/net48/JalmetraCryptoCard.exe" "$@"
