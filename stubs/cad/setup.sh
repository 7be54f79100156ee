#!/bin/bash
# Stand-in for the CAD program (version 2024) that the wizard installs into. It lays out the
# program's folder tree under RUNDIR/cad, puts the stand-in tools prjtool.exe and putuser.exe
# (stubs/cad/prjtool, stubs/cad/putuser) into its Prg folder and seeds the registry values
# HKLM\SOFTWARE\Nemetschek\Allplan\2024.0\InstallRoot in Mono's file registry.
#   setup.sh RUNDIR [--workgroup] [--registry DIR]
#   --workgroup     NetManager.xml Active 1, Net/Net/data.cfg and user.cfg (UTF-16): workgroup mode
#   --registry DIR  Mono's machine registry folder (default RUNDIR/registry; /etc/mono/registry as root)
# Run the wizard with MONO_IOMAP=all MONO_REGISTRY_PATH=<registry folder> (the last line printed).
set -e
HERE=$(cd "$(dirname "$0")" && pwd)
RUNDIR=$(mkdir -p "$1" && cd "$1" && pwd)
shift
ACTIVE=0
REG="$RUNDIR/registry"
while [ $# -gt 0 ]; do
    case "$1" in
        --workgroup) ACTIVE=1 ;;
        --registry) REG="$2"; shift ;;
    esac
    shift
done
CAD="$RUNDIR/cad"
NET="$CAD/Net"

# Folder tree; the wizard names some folders in two cases, the second one is a link.
rm -rf "$CAD"
mkdir -p "$CAD/Program/Prg" "$CAD/ProgramData/ETC" "$NET/Std" "$NET/Prj" "$NET/Net" "$CAD/Data"
ln -s Prg "$CAD/Program/PRG"
ln -s ETC "$CAD/ProgramData/etc"
ln -s Std "$NET/STD"
ln -s Prj "$NET/PRJ"

for t in prjtool putuser; do
    dotnet build "$HERE/$t/$t.vbproj" -c Release -v q -nologo >/dev/null || { echo "build of $t failed" >&2; exit 1; }
    cp "$HERE/$t/bin/Release/net48/$t.exe" "$CAD/Program/Prg/"
done

# Two sample projects.
mkdir -p "$NET/Prj/Musterhaus.prj" "$NET/Prj/Anbau.prj"
cat > "$NET/Prj/Project.Dat.xml" <<XML
<?xml version="1.0" encoding="utf-8"?>
<AllplanProjectData>
  <Project>
    <Number>1</Number>
    <Name>Musterhaus</Name>
  </Project>
  <Project>
    <Number>2</Number>
    <Name>Anbau</Name>
  </Project>
</AllplanProjectData>
XML

cat > "$CAD/ProgramData/ETC/NetManager.xml" <<XML
<?xml version="1.0" encoding="utf-8"?>
<AllplanNetManagerSettings>
  <Path>$NET</Path>
  <Active>$ACTIVE</Active>
</AllplanNetManagerSettings>
XML

# Workgroup: the master's data.cfg ("<machine>\<net path>") and the users (UTF-16 with BOM); the
# project list of the master is the one in Prj.
utf16() { printf '\xff\xfe'; iconv -f UTF-8 -t UTF-16LE; }
if [ $ACTIVE = 1 ]; then
    ME=$(id -un)
    mkdir -p "$NET/Usr/planer" "$NET/Usr/$ME"
    printf '%s\r\n' "$(uname -n)${NET//\//\\}" | utf16 > "$NET/Net/data.cfg"
    printf '%s\r\n' "; workgroup users: id|iddir|pwd|username|x|path (the wizard takes pwd 1 as admin)" \
        "1|planer|0|planer|0|$NET\\Usr\\planer" "2|$ME|1|$ME|0|$NET\\Usr\\$ME" | utf16 > "$NET/Net/user.cfg"
    ln -s ../Prj/Project.Dat.xml "$NET/Net/Project.Dat.xml"
fi

# Registry values (Mono keeps a key as <registry>/LocalMachine/<key path in lower case>/values.xml).
KEY="$REG/LocalMachine/software/nemetschek/allplan/2024.0/installroot"
mkdir -p "$KEY"
{
    echo "<values>"
    for v in "ProgramDrive=$CAD" ProgramPath=/Program/Prg "ProgramDataDrive=$CAD" ProgramDataPath=/ProgramData \
             "NetDrive=$CAD" NetPath=/Net "DataDrive=$CAD" DataPath=/Data; do
        echo "<value name=\"${v%%=*}\" type=\"string\">${v#*=}</value>"
    done
    echo "</values>"
} > "$KEY/values.xml"
echo "MONO_IOMAP=all MONO_REGISTRY_PATH=$REG"
