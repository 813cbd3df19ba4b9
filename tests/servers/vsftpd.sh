# Debian's vsftpd on 127.0.0.1 at PORT_BASE+21, with its own configuration in a temporary folder:
# local logins (TEST_USER with TEST_PASSWORD) with write access, passive data ports
# PORT_BASE+100 to PORT_BASE+199 on 127.0.0.1, and active (PORT/EPRT) data connections.
# TLS with a self-made certificate: optional (explicit FTPS, AUTH TLS) on that port, and implicit
# FTPS at PORT_BASE+990 (passive ports PORT_BASE+700 to +799), which also asks for a client
# certificate signed by the self-made client certificate (TEST_FTPS_CLIENT_CERT, a PKCS#12 file
# without a password). require_ssl_reuse is off: Mono's SslStream does not resume the control
# connection's TLS session on the data connections.
# Exports TEST_FTP_PORT, TEST_FTPS_IMPLICIT_PORT, TEST_FTPS_CLIENT_CERT and TEST_FTP_LOG (the
# protocol log).
export TEST_FTP_PORT=$((PORT_BASE + 21)) TEST_FTPS_IMPLICIT_PORT=$((PORT_BASE + 990))
vsftpd_dir=$(mktemp -d /tmp/qz-vsftpd.XXXXXX) || return 1
chmod 755 "$vsftpd_dir"
mkdir -p "$vsftpd_dir/empty"
export TEST_FTP_LOG="$vsftpd_dir/vsftpd.log" TEST_FTPS_CLIENT_CERT="$vsftpd_dir/client.pfx"
for name in server client; do
  openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj "/CN=qz-test-$name" \
    -keyout "$vsftpd_dir/$name.key" -out "$vsftpd_dir/$name.pem" 2>/dev/null || return 1
done
openssl pkcs12 -export -in "$vsftpd_dir/client.pem" -inkey "$vsftpd_dir/client.key" -passout pass: \
  -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out "$TEST_FTPS_CLIENT_CERT" || return 1
chmod 644 "$TEST_FTPS_CLIENT_CERT"
cat > "$vsftpd_dir/vsftpd.conf" <<CONFIG
listen=YES
listen_ipv6=NO
listen_address=127.0.0.1
listen_port=$TEST_FTP_PORT
background=NO
anonymous_enable=NO
local_enable=YES
write_enable=YES
local_umask=022
pam_service_name=vsftpd
pasv_enable=YES
pasv_min_port=$((PORT_BASE + 100))
pasv_max_port=$((PORT_BASE + 199))
pasv_address=127.0.0.1
port_enable=YES
secure_chroot_dir=$vsftpd_dir/empty
seccomp_sandbox=NO
isolate=NO
isolate_network=NO
xferlog_enable=YES
xferlog_std_format=NO
log_ftp_protocol=YES
vsftpd_log_file=$TEST_FTP_LOG
ssl_enable=YES
ssl_tlsv1=YES
ssl_sslv2=NO
ssl_sslv3=NO
ssl_ciphers=HIGH
rsa_cert_file=$vsftpd_dir/server.pem
rsa_private_key_file=$vsftpd_dir/server.key
allow_anon_ssl=NO
force_local_logins_ssl=NO
force_local_data_ssl=NO
require_ssl_reuse=NO
CONFIG
sed -e "s/^listen_port=.*/listen_port=$TEST_FTPS_IMPLICIT_PORT/" \
  -e "s/^pasv_min_port=.*/pasv_min_port=$((PORT_BASE + 700))/" -e "s/^pasv_max_port=.*/pasv_max_port=$((PORT_BASE + 799))/" \
  "$vsftpd_dir/vsftpd.conf" > "$vsftpd_dir/vsftpd-implicit.conf"
cat >> "$vsftpd_dir/vsftpd-implicit.conf" <<CONFIG
implicit_ssl=YES
require_cert=YES
validate_cert=YES
ca_certs_file=$vsftpd_dir/client.pem
CONFIG
for conf in vsftpd vsftpd-implicit; do
  /usr/sbin/vsftpd "$vsftpd_dir/$conf.conf" &
  server_pids="$server_pids $!"
done
for port in $TEST_FTP_PORT $TEST_FTPS_IMPLICIT_PORT; do
  for _ in $(seq 50); do
    (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break
    sleep 0.1
  done
  (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null || { cat "$TEST_FTP_LOG" 2>/dev/null; return 1; }
done
