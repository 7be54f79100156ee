#!/bin/bash
# Starts the wizard on this machine with its stand-ins: the SFTP server stand-in (sshd on
# 127.0.0.1:2222, needs root), the CAD program's stand-in (folder tree and registry in RUNDIR) and
# the settings file stubs/BIMeasyWizard.ini (unless RUNDIR has one), which points the wizard at 127.0.0.1.
#   stubs/start-wizard.sh [RUNDIR] [--workgroup]     (RUNDIR defaults to /tmp/bimeasy-run)
# Without a display it starts Xvfb on :99. The stand-in server stays up until stubs/sftp-server/stop.sh RUNDIR.
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=$(mkdir -p "${1:-/tmp/bimeasy-run}" && cd "${1:-/tmp/bimeasy-run}" && pwd)
shift || true
dotnet build "$ROOT/src/syroraBIMeasyWizard.vbproj" -nologo -v q
bash "$ROOT/stubs/cad/setup.sh" "$RUN" "$@" >/dev/null
[ -f "$RUN/sshd.pid" ] && kill -0 "$(cat "$RUN/sshd.pid")" 2>/dev/null || bash "$ROOT/stubs/sftp-server/start.sh" "$RUN"
mkdir -p "$RUN/config/syrora"
cp -n "$ROOT/stubs/BIMeasyWizard.ini" "$RUN/config/syrora/BIMeasyWizard.ini"
export MONO_IOMAP=all MONO_REGISTRY_PATH="$RUN/registry" XDG_CONFIG_HOME="$RUN/config" XDG_DATA_HOME="$RUN/data"
if [ -z "$DISPLAY" ]; then
    Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
    export DISPLAY=:99
    sleep 1
fi
exec mono "$ROOT/src/bin/Debug/net48/syroraBIMeasyWizard.exe"
