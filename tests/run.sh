#!/usr/bin/env bash
# The README's test command: builds the stand-ins of stubs/, FileTools and its tests, then runs
# them under Mono and Xvfb in a Japanese locale, with "\" in paths mapped by MONO_IOMAP.
set -u
cd "$(dirname "$0")/.."
bash stubs/build.sh >/dev/null || exit 1
export PATH="$PWD/stubs/bin:$PATH" LD_LIBRARY_PATH="$PWD/stubs/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export CONTROL_PANEL_LOG=$(mktemp)

# Servers on 127.0.0.1, ended when the tests end: HTTP (python3 http.server on a folder the tests
# fill), FTP (vsftpd, with a local user ftptest), SMTP (aiosmtpd, keeping what it receives in a maildir).
srv=$(mktemp -d) pids=()
chmod 755 "$srv"
trap 'kill "${pids[@]}" 2>/dev/null; rm -rf "$srv"' EXIT
free_port() { /usr/bin/python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])'; }
mkdir -p "$srv/http" "$srv/ftp" "$srv/empty"
port=$(free_port)
/usr/bin/python3 -m http.server "$port" --bind 127.0.0.1 --directory "$srv/http" >/dev/null 2>&1 & pids+=($!)
export HTTP_ROOT=$srv/http HTTP_URL=http://127.0.0.1:$port
id ftptest >/dev/null 2>&1 || useradd -M -s /bin/bash ftptest
usermod -d "$srv/ftp" ftptest  # vsftpd changes to the home folder before local_root
echo 'ftptest:ftp-secret' | chpasswd
chown ftptest "$srv/ftp"
port=$(free_port)
cat > "$srv/vsftpd.conf" <<CONF
listen=YES
listen_address=127.0.0.1
listen_port=$port
background=NO
anonymous_enable=NO
local_enable=YES
write_enable=YES
local_root=$srv/ftp
secure_chroot_dir=$srv/empty
seccomp_sandbox=NO
pasv_address=127.0.0.1
CONF
vsftpd "$srv/vsftpd.conf" & pids+=($!)
export FTP_URL=ftp://127.0.0.1:$port FTP_ROOT=$srv/ftp FTP_USER=ftptest FTP_PASSWORD=ftp-secret
port=$(free_port)
/usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$port" -c aiosmtpd.handlers.Mailbox "$srv/mail" & pids+=($!)
export SMTP_PORT=$port SMTP_MAILDIR=$srv/mail
# CUPS with one queue (its device is never written to), the default printer for the printing jobs.
if ! lpstat -r 2>/dev/null | grep -q "is running"; then
    cupsd -f & pids+=($!)
    for _ in $(seq 50); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 0.2; done
fi
lpadmin -p TestPrinter -E -v socket://127.0.0.1:9 -m drv:///sample.drv/generic.ppd 2>/dev/null
lpadmin -d TestPrinter
sleep 1

export LANG=ja_JP.UTF-8 MONO_IOMAP=all DOTNET_CLI_UI_LANGUAGE=en VSLANG=1033 DOTNET_NOLOGO=1 DOTNET_CLI_TELEMETRY_OPTOUT=1
log=$(mktemp)
xvfb-run -a -s "-screen 0 1280x1024x24" dotnet test tests "$@" 2>&1 | grep -v "warning BC" | tee "$log"
rc=${PIPESTATUS[0]}
# a plain closing line: N passed, N failed
sed -n 's/.*Failed: *\([0-9]*\), *Passed: *\([0-9]*\).*/\2 passed, \1 failed/p' "$log" | tail -1
rm -f "$log" "$CONTROL_PANEL_LOG"
exit "$rc"
