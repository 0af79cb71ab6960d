#!/bin/bash
# Sets this machine up for VANSFTPComm under Mono (README.md): Debian's packages, the kernel32
# and cmd stand-ins, and the local SFTP center on 127.0.0.1 port 2222. Run as root; safe to run
# again.
set -e
cd "$(dirname "$0")"
export DEBIAN_FRONTEND=noninteractive
apt-get update
apt-get install -y mono-devel libmono-system-windows-forms4.0-cil libmono-system-management4.0-cil \
    libmono-i18n-cjk4.0-cil xvfb xauth putty-tools openssh-server gcc

gcc -shared -fPIC -o /usr/local/lib/libkernel32.so kernel32.c
ldconfig
install -m 755 cmd /usr/local/bin/cmd

# The center's account is zaiko.ini's USERID; its password is the SDNVANCom stand-in's.
ini() { sed -n "s/^$1=//p" ../src/ini/zaiko.ini | tr -d '\r'; }
user=$(ini USERID)
id "$user" >/dev/null 2>&1 || useradd -M -s /usr/sbin/nologin "$user"
echo "$user:$user$(ini SUBCD)" | chpasswd
mkdir -p "/srv/vancenter/$user/in"
chown root:root /srv/vancenter
chmod 755 /srv/vancenter
chown -R "$user" "/srv/vancenter/$user"
mkdir -p /run/sshd
ssh-keygen -A
if ! { [ -f /run/vancenter-sshd.pid ] && kill -0 "$(cat /run/vancenter-sshd.pid)" 2>/dev/null; }; then
    /usr/sbin/sshd -f "$PWD/sshd_config"
fi
