# ProFTPD on 127.0.0.1 at PORT_BASE+2121, for what vsftpd does not answer: MODE Z (mod_deflate)
# and CCC (mod_tls). Debian's proftpd-core conflicts with vsftpd (both are the ftp-server), so
# its packages are not installed: apt-get download fetches them once into PROFTPD_CACHE and
# dpkg -x unpacks them into a temporary folder, whose proftpd runs with its own configuration
# there: local logins (TEST_USER with TEST_PASSWORD) with write access, passive data ports
# PORT_BASE+800 to PORT_BASE+899, TLS optional (explicit FTPS) with a self-made certificate, and
# MODE Z. Exports TEST_PROFTPD_PORT.
export TEST_PROFTPD_PORT=$((PORT_BASE + 2121))
PROFTPD_CACHE=${PROFTPD_CACHE:-/var/cache/qz-proftpd}
if ! ls "$PROFTPD_CACHE"/proftpd-mod-crypto_*.deb >/dev/null 2>&1; then
  mkdir -p "$PROFTPD_CACHE" && chown _apt "$PROFTPD_CACHE" 2>/dev/null
  (cd "$PROFTPD_CACHE" && apt-get download -qq proftpd-core proftpd-mod-crypto) || return 1
fi
proftpd_dir=$(mktemp -d /tmp/qz-proftpd.XXXXXX) || return 1
chmod 755 "$proftpd_dir"
for deb in "$PROFTPD_CACHE"/proftpd-core_*.deb "$PROFTPD_CACHE"/proftpd-mod-crypto_*.deb; do
  dpkg -x "$deb" "$proftpd_dir/root" || return 1
done
openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj "/CN=qz-test-proftpd" \
  -keyout "$proftpd_dir/server.key" -out "$proftpd_dir/server.pem" 2>/dev/null || return 1
cat > "$proftpd_dir/proftpd.conf" <<CONFIG
ServerName "Quatezo test ProFTPD"
ServerType standalone
DefaultAddress 127.0.0.1
SocketBindTight on
Port $TEST_PROFTPD_PORT
PassivePorts $((PORT_BASE + 800)) $((PORT_BASE + 899))
User nobody
Group nogroup
PidFile $proftpd_dir/proftpd.pid
ScoreboardFile $proftpd_dir/proftpd.scoreboard
DelayEngine off
WtmpLog off
UseReverseDNS off
AuthOrder mod_auth_unix.c
Umask 022
AllowOverwrite on
SystemLog $proftpd_dir/proftpd.log
ModulePath $proftpd_dir/root/usr/lib/proftpd
LoadModule mod_deflate.c
LoadModule mod_tls.c
DeflateEngine on
DeflateLog $proftpd_dir/deflate.log
TLSEngine on
TLSLog $proftpd_dir/tls.log
TLSProtocol TLSv1 TLSv1.1 TLSv1.2
TLSRSACertificateFile $proftpd_dir/server.pem
TLSRSACertificateKeyFile $proftpd_dir/server.key
TLSVerifyClient off
TLSRequired off
TLSOptions AllowClientRenegotiations NoSessionReuseRequired
CONFIG
"$proftpd_dir/root/usr/sbin/proftpd" -n -c "$proftpd_dir/proftpd.conf" >"$proftpd_dir/stdout.log" 2>&1 &
server_pids="$server_pids $!"
for _ in $(seq 50); do
  (exec 3<>/dev/tcp/127.0.0.1/$TEST_PROFTPD_PORT) 2>/dev/null && break
  sleep 0.1
done
(exec 3<>/dev/tcp/127.0.0.1/$TEST_PROFTPD_PORT) 2>/dev/null || { cat "$proftpd_dir"/*.log; return 1; }
