# Debian's ftp-proxy on 127.0.0.1 at PORT_BASE+2021: an FTP proxy of the USER kind, which takes the
# server from the login name ("USER name@host:port") and relays the control and data connections
# (its passive ports PORT_BASE+400 to PORT_BASE+499, its own to the server PORT_BASE+500 to +599).
# Exports TEST_FTP_USER_PROXY_PORT.
export TEST_FTP_USER_PROXY_PORT=$((PORT_BASE + 2021))
ftp_proxy_dir=$(mktemp -d /tmp/qz-ftp-proxy.XXXXXX) || return 1
chmod 777 "$ftp_proxy_dir"
cat > "$ftp_proxy_dir/ftp-proxy.conf" <<CONFIG
[-Global-]
Listen 127.0.0.1
Port $TEST_FTP_USER_PROXY_PORT
DestinationAddress 127.0.0.1
AllowMagicUser yes
PassiveMinDataPort $((PORT_BASE + 400))
PassiveMaxDataPort $((PORT_BASE + 499))
DestinationMinPort $((PORT_BASE + 500))
DestinationMaxPort $((PORT_BASE + 599))
ActiveMinDataPort $((PORT_BASE + 600))
ActiveMaxDataPort $((PORT_BASE + 699))
LogDestination $ftp_proxy_dir/ftp-proxy.log
PidFile $ftp_proxy_dir/ftp-proxy.pid
User nobody
Group nogroup
CONFIG
/usr/sbin/ftp-proxy -d -n -f "$ftp_proxy_dir/ftp-proxy.conf" &
server_pids="$server_pids $!"
for _ in $(seq 50); do
  (exec 3<>/dev/tcp/127.0.0.1/$TEST_FTP_USER_PROXY_PORT) 2>/dev/null && break
  sleep 0.1
done
(exec 3<>/dev/tcp/127.0.0.1/$TEST_FTP_USER_PROXY_PORT) 2>/dev/null || { cat "$ftp_proxy_dir/ftp-proxy.log" 2>/dev/null; return 1; }
