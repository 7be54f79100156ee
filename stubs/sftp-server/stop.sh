#!/bin/bash
# Stops the SFTP server stand-in that start.sh RUNDIR started (the sshd whose pid is in RUNDIR/sshd.pid).
[ -f "$1/sshd.pid" ] && kill "$(cat "$1/sshd.pid")"
