# Debian's vsftpd on 127.0.0.1 at PORT_BASE+21, with its own configuration in a temporary folder:
# local logins (TEST_USER with TEST_PASSWORD) with write access, passive data ports
# PORT_BASE+100 to PORT_BASE+199 on 127.0.0.1, and active (PORT/EPRT) data connections.
# Exports TEST_FTP_PORT and TEST_FTP_LOG (the protocol log).
export TEST_FTP_PORT=$((PORT_BASE + 21))
vsftpd_dir=$(mktemp -d /tmp/qz-vsftpd.XXXXXX) || return 1
chmod 755 "$vsftpd_dir"
mkdir -p "$vsftpd_dir/empty"
export TEST_FTP_LOG="$vsftpd_dir/vsftpd.log"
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
CONFIG
/usr/sbin/vsftpd "$vsftpd_dir/vsftpd.conf" &
server_pids="$server_pids $!"
for _ in $(seq 50); do
  (exec 3<>/dev/tcp/127.0.0.1/$TEST_FTP_PORT) 2>/dev/null && break
  sleep 0.1
done
(exec 3<>/dev/tcp/127.0.0.1/$TEST_FTP_PORT) 2>/dev/null || { cat "$TEST_FTP_LOG" 2>/dev/null; return 1; }
