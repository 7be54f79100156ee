#!/bin/bash
# SFTP server stand-in for the wizard: Debian's OpenSSH sshd on 127.0.0.1 port 2222, user bimeasy
# (password bimeasy-sftp), serving /home/bimeasy/web (the wizard's sFTPfolder "web") with web.ini
# and the packages webNNNN.zip made from data/. It serves no licence list.
# Usage (as root): start.sh RUNDIR   (host keys, config, pid file and log go into RUNDIR)
set -e
RUN=$(realpath -m "$1")
DATA=$(dirname "$(realpath "$0")")/data
WEB=/home/bimeasy/web

mkdir -p "$RUN" /run/sshd
id bimeasy >/dev/null 2>&1 || useradd -m bimeasy
echo bimeasy:bimeasy-sftp | chpasswd
[ -f "$RUN/ssh_host_ed25519_key" ] || ssh-keygen -q -t ed25519 -N "" -f "$RUN/ssh_host_ed25519_key"

cat > "$RUN/sshd_config" <<CONF
ListenAddress 127.0.0.1
Port 2222
HostKey $RUN/ssh_host_ed25519_key
PidFile $RUN/sshd.pid
PasswordAuthentication yes
KbdInteractiveAuthentication no
UsePAM yes
PermitRootLogin no
Subsystem sftp internal-sftp
CONF

# web.ini is kept as UTF-8 text in git; the wizard reads it as UTF-16LE with BOM and CRLF lines.
rm -rf "$WEB"
mkdir -p "$WEB"
{ printf '\xff\xfe'; sed 's/$/\r/' "$DATA/web.ini.txt" | iconv -f UTF-8 -t UTF-16LE; } > "$WEB/web.ini"
for d in "$DATA"/web[0-9][0-9][0-9][0-9]; do
    (cd "$d" && zip -q -r -D -X "$WEB/$(basename "$d").zip" .)
done
chown -R bimeasy:bimeasy "$WEB"

/usr/sbin/sshd -f "$RUN/sshd_config" -E "$RUN/sshd.log"
for i in $(seq 50); do
    (echo > /dev/tcp/127.0.0.1/2222) 2>/dev/null && exit 0
    sleep 0.2
done
echo "sshd did not start, see $RUN/sshd.log" >&2
exit 1
