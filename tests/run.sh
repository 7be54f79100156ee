#!/bin/bash
# Builds the wizard and its tests, sets up the stand-ins (CAD program in a run folder, SFTP server
# on 127.0.0.1:2222, which needs root) and runs all tests under Mono and Xvfb.
#   bash tests/run.sh        (run folder: BIMEASY_RUN, default /tmp/bimeasy-test-run)
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=${BIMEASY_RUN:-/tmp/bimeasy-test-run}
RUNNER=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
dotnet build "$ROOT/tests/syroraBIMeasyWizard.Tests/syroraBIMeasyWizard.Tests.vbproj" -nologo -v q || exit 1
bash "$ROOT/stubs/cad/setup.sh" "$RUN" >/dev/null || exit 1
STARTED=0
if ! (echo > /dev/tcp/127.0.0.1/2222) 2>/dev/null; then
    bash "$ROOT/stubs/sftp-server/start.sh" "$RUN" || exit 1
    STARTED=1
fi
export MONO_IOMAP=all MONO_REGISTRY_PATH="$RUN/registry" BIMEASY_RUN="$RUN" XDG_CONFIG_HOME="$RUN/config" XDG_DATA_HOME="$RUN/data"
xvfb-run -a mono "$RUNNER" "$ROOT/tests/syroraBIMeasyWizard.Tests/bin/Debug/net48/syroraBIMeasyWizard.Tests.dll" -parallel none -noshadow "$@" | tee "$RUN/tests.log"
RC=${PIPESTATUS[0]}
[ $STARTED = 1 ] && bash "$ROOT/stubs/sftp-server/stop.sh" "$RUN"
LINE=$(grep -a "Total:" "$RUN/tests.log" | tail -1)
num() { echo "$LINE" | sed -n "s/.*$1: \([0-9]*\).*/\1/p"; }
TOTAL=$(num Total); ERR=$(num Errors); FAIL=$(num Failed); SKIP=$(num Skipped)
echo "$((${TOTAL:-0} - ${ERR:-0} - ${FAIL:-0} - ${SKIP:-0})) passed, $((${ERR:-0} + ${FAIL:-0})) failed"
exit $RC
