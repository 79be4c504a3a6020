#!/usr/bin/env bash
# Local servers for the engine's transfer and mail jobs (tests/CaldaZa.Tests/TransferJobsTests.vb),
# all on 127.0.0.1 with one user rbxtest / rbx-pass1:
#   FTP 2121 (vsftpd, passive ports 30000-30100)   SFTP 2222 (OpenSSH internal-sftp)
#   IMAP 1143 and POP3 1110 (Dovecot; folders INBOX and Archive)
#   SMTP 2525 (aiosmtpd, AUTH PLAIN/LOGIN; each message is written to $D/smtp-out/*.eml)
#   HTTP 8088 (each POST body is written to $D/http-out/*.bin; the reply is "received N bytes")
#   label service 8089 (stubs/LabelService, built here with dotnet build; the ZPL helper's proxy)
# Needs root and the Debian packages openssh-server vsftpd dovecot-imapd dovecot-pop3d python3-aiosmtpd.
# Installs nothing. Run it again at will: a server already listening on its port is left alone.
# D is $CALDAZA_SERVERS (default /tmp/caldaza-servers). Stop: kill $(cat $D/*.pid); doveadm -c $D/dovecot.conf stop
set -euo pipefail
D=${CALDAZA_SERVERS:-/tmp/caldaza-servers}; U=rbxtest; P=rbx-pass1
up() { (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null; }
mkdir -p "$D/mail" "$D/smtp-out" "$D/http-out" "$D/dovecot-run" /var/run/vsftpd/empty /run/sshd
id "$U" >/dev/null 2>&1 || useradd -m -s /bin/bash "$U"
echo "$U:$P" | chpasswd
chown "$U" "$D/mail"

if ! up 2121; then
  cat > "$D/vsftpd.conf" <<EOF
listen=YES
listen_address=127.0.0.1
listen_port=2121
anonymous_enable=NO
local_enable=YES
write_enable=YES
local_umask=022
pasv_enable=YES
pasv_address=127.0.0.1
pasv_min_port=30000
pasv_max_port=30100
secure_chroot_dir=/var/run/vsftpd/empty
pam_service_name=vsftpd
seccomp_sandbox=NO
delay_failed_login=0
background=NO
EOF
  nohup /usr/sbin/vsftpd "$D/vsftpd.conf" > "$D/vsftpd.log" 2>&1 &
  echo $! > "$D/vsftpd.pid"
fi

if ! up 2222; then
  [ -f "$D/ssh_host_ed25519_key" ] || ssh-keygen -q -t ed25519 -N '' -f "$D/ssh_host_ed25519_key"
  cat > "$D/sshd_config" <<EOF
Port 2222
ListenAddress 127.0.0.1
HostKey $D/ssh_host_ed25519_key
PasswordAuthentication yes
KbdInteractiveAuthentication no
UsePAM no
PidFile $D/sshd.pid
Subsystem sftp internal-sftp
EOF
  /usr/sbin/sshd -f "$D/sshd_config"
fi

if ! up 1143 || ! up 1110; then
  echo "$U:{PLAIN}$P:$(id -u $U):$(id -g $U)::$D/mail/$U" > "$D/dovecot.passwd"
  cat > "$D/dovecot.conf" <<EOF
protocols = imap pop3
listen = 127.0.0.1
base_dir = $D/dovecot-run
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain login
auth_failure_delay = 0
mail_location = maildir:~/Maildir
log_path = $D/dovecot.log
passdb {
  driver = passwd-file
  args = scheme=PLAIN $D/dovecot.passwd
}
userdb {
  driver = passwd-file
  args = $D/dovecot.passwd
}
service imap-login {
  inet_listener imap {
    address = 127.0.0.1
    port = 1143
  }
  inet_listener imaps {
    port = 0
  }
}
service pop3-login {
  inet_listener pop3 {
    address = 127.0.0.1
    port = 1110
  }
  inet_listener pop3s {
    port = 0
  }
}
service anvil {
  unix_listener anvil-auth-penalty {
    mode = 0
  }
}
namespace inbox {
  inbox = yes
  separator = /
  mailbox Archive {
    auto = create
  }
}
EOF
  dovecot -c "$D/dovecot.conf"
fi

if ! up 2525; then
  cat > "$D/smtp.py" <<'EOF'
import sys, time, os, itertools
from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult, LoginPassword
out, user, pw, port = sys.argv[1], sys.argv[2].encode(), sys.argv[3].encode(), int(sys.argv[4])
n = itertools.count()
class Handler:
    async def handle_DATA(self, server, session, envelope):
        with open(os.path.join(out, "%d-%d.eml" % (time.time_ns(), next(n))), "wb") as f:
            f.write(envelope.original_content)
        return "250 OK"
def auth(server, session, envelope, mechanism, data):
    ok = isinstance(data, LoginPassword) and data.login == user and data.password == pw
    return AuthResult(success=ok, handled=False)
Controller(Handler(), hostname="127.0.0.1", port=port, authenticator=auth, auth_require_tls=False).start()
while True: time.sleep(3600)
EOF
  nohup /usr/bin/python3 "$D/smtp.py" "$D/smtp-out" "$U" "$P" 2525 > "$D/smtp.log" 2>&1 &
  echo $! > "$D/smtp.pid"
fi

if ! up 8088; then
  cat > "$D/httprecv.py" <<'EOF'
import sys, os, time, itertools
from http.server import HTTPServer, BaseHTTPRequestHandler
out, port = sys.argv[1], int(sys.argv[2]); n = itertools.count()
class H(BaseHTTPRequestHandler):
    def do_POST(self):
        body = self.rfile.read(int(self.headers.get('Content-Length', 0)))
        with open(os.path.join(out, "%d-%d.bin" % (time.time_ns(), next(n))), "wb") as f:
            f.write(body)
        reply = ("received %d bytes" % len(body)).encode()
        self.send_response(200); self.send_header('Content-Length', str(len(reply))); self.end_headers(); self.wfile.write(reply)
    do_GET = do_HEAD = lambda self: (self.send_response(200), self.send_header('Content-Length', '0'), self.end_headers())
HTTPServer(("127.0.0.1", port), H).serve_forever()
EOF
  nohup /usr/bin/python3 "$D/httprecv.py" "$D/http-out" 8088 > "$D/http.log" 2>&1 &
  echo $! > "$D/http.pid"
fi

if ! up 8089; then
  dotnet build "$(dirname "$0")/../stubs/LabelService/LabelService.vbproj" -o "$D/labelservice" -nologo -v q
  nohup mono "$D/labelservice/LabelService.exe" 8089 > "$D/labelservice.log" 2>&1 &
  echo $! > "$D/labelservice.pid"
fi

for port in 2121 2222 1143 1110 2525 8088 8089; do
  for i in $(seq 100); do up $port && break; sleep 0.1; done
  up $port || { echo "servers.sh: nothing listens on 127.0.0.1:$port (logs in $D)" >&2; exit 1; }
done
echo "servers.sh: FTP 2121, SFTP 2222, IMAP 1143, POP3 1110, SMTP 2525, HTTP 8088, label service 8089 up on 127.0.0.1 ($D)"
