# The proxy servers on 127.0.0.1, each with its own configuration in a temporary folder:
# - microsocks (SOCKS5) at PORT_BASE+1080 without a login, at PORT_BASE+1081 with
#   TEST_PROXY_USER and TEST_PROXY_PASSWORD;
# - dante-server's danted (SOCKS4) at PORT_BASE+1082;
# - OpenSSH's dynamic forwarding (ssh -D, SOCKS4A; danted takes a SOCKS4A request's 0.0.0.1 for
#   an address) at PORT_BASE+1083, through the test sshd, started as soon as that answers;
# - tinyproxy (HTTP CONNECT, every port allowed) at PORT_BASE+3128, and with Basic
#   authentication at PORT_BASE+3129;
# - squid (HTTP CONNECT to every port) with NTLM authentication at PORT_BASE+3130; its helper
#   ntlm_fake_auth takes any user and password.
# Exports TEST_SOCKS5_PORT, TEST_SOCKS5_AUTH_PORT, TEST_SOCKS4_PORT, TEST_SOCKS4A_PORT,
# TEST_HTTP_PROXY_PORT, TEST_HTTP_PROXY_AUTH_PORT, TEST_HTTP_PROXY_NTLM_PORT, TEST_PROXY_USER and
# TEST_PROXY_PASSWORD.
export TEST_SOCKS5_PORT=$((PORT_BASE + 1080)) TEST_SOCKS5_AUTH_PORT=$((PORT_BASE + 1081))
export TEST_SOCKS4_PORT=$((PORT_BASE + 1082)) TEST_SOCKS4A_PORT=$((PORT_BASE + 1083))
export TEST_HTTP_PROXY_PORT=$((PORT_BASE + 3128)) TEST_HTTP_PROXY_AUTH_PORT=$((PORT_BASE + 3129))
export TEST_HTTP_PROXY_NTLM_PORT=$((PORT_BASE + 3130))
export TEST_PROXY_USER=qzproxy TEST_PROXY_PASSWORD=Qz-proxy-pass-1
proxy_dir=$(mktemp -d /tmp/qz-proxies.XXXXXX) || return 1
chmod 777 "$proxy_dir"

microsocks -i 127.0.0.1 -p "$TEST_SOCKS5_PORT" >"$proxy_dir/microsocks.log" 2>&1 &
server_pids="$server_pids $!"
microsocks -i 127.0.0.1 -p "$TEST_SOCKS5_AUTH_PORT" -u "$TEST_PROXY_USER" -P "$TEST_PROXY_PASSWORD" \
  >"$proxy_dir/microsocks-auth.log" 2>&1 &
server_pids="$server_pids $!"

cat > "$proxy_dir/danted.conf" <<CONFIG
logoutput: $proxy_dir/danted.log
internal: 127.0.0.1 port = $TEST_SOCKS4_PORT
external: 127.0.0.1
clientmethod: none
socksmethod: none
user.privileged: root
user.unprivileged: nobody
client pass {
  from: 127.0.0.0/8 to: 0.0.0.0/0
}
socks pass {
  from: 127.0.0.0/8 to: 0.0.0.0/0
  command: connect bind bindreply
  log: error
}
CONFIG
/usr/sbin/danted -f "$proxy_dir/danted.conf" -p "$proxy_dir/danted.pid" >/dev/null 2>&1 &
server_pids="$server_pids $!"

printf '#!/bin/sh\necho "$TEST_PASSWORD"\n' > "$proxy_dir/askpass"
chmod 755 "$proxy_dir/askpass"
(
  for _ in $(seq 300); do
    (exec 3<>/dev/tcp/127.0.0.1/$((PORT_BASE + 22))) 2>/dev/null && break
    sleep 0.1
  done
  SSH_ASKPASS="$proxy_dir/askpass" SSH_ASKPASS_REQUIRE=force exec ssh -N -p $((PORT_BASE + 22)) \
    -D "127.0.0.1:$TEST_SOCKS4A_PORT" -o StrictHostKeyChecking=no -o UserKnownHostsFile=/dev/null \
    -o PubkeyAuthentication=no -o ServerAliveInterval=30 "$TEST_USER@127.0.0.1" </dev/null >"$proxy_dir/ssh-D.log" 2>&1
) &
server_pids="$server_pids $!"

for auth in "" BasicAuth; do
  port=$TEST_HTTP_PROXY_PORT
  [ -n "$auth" ] && port=$TEST_HTTP_PROXY_AUTH_PORT
  cat > "$proxy_dir/tinyproxy$port.conf" <<CONFIG
User nobody
Group nogroup
Port $port
Listen 127.0.0.1
Timeout 60
MaxClients 20
Allow 127.0.0.1
LogFile "$proxy_dir/tinyproxy$port.log"
PidFile "$proxy_dir/tinyproxy$port.pid"
CONFIG
  [ -n "$auth" ] && echo "BasicAuth $TEST_PROXY_USER $TEST_PROXY_PASSWORD" >> "$proxy_dir/tinyproxy$port.conf"
  tinyproxy -d -c "$proxy_dir/tinyproxy$port.conf" >/dev/null 2>&1 &
  server_pids="$server_pids $!"
done

cat > "$proxy_dir/squid.conf" <<CONFIG
http_port 127.0.0.1:$TEST_HTTP_PROXY_NTLM_PORT
pid_filename $proxy_dir/squid.pid
access_log stdio:$proxy_dir/squid-access.log
cache_log $proxy_dir/squid-cache.log
cache deny all
shutdown_lifetime 0 seconds
auth_param ntlm program /usr/lib/squid/ntlm_fake_auth
auth_param ntlm children 2
acl authed proxy_auth REQUIRED
http_access allow authed
http_access deny all
CONFIG
squid -N -f "$proxy_dir/squid.conf" >"$proxy_dir/squid.log" 2>&1 &
server_pids="$server_pids $!"

for port in $TEST_SOCKS5_PORT $TEST_SOCKS5_AUTH_PORT $TEST_SOCKS4_PORT $TEST_HTTP_PROXY_PORT $TEST_HTTP_PROXY_AUTH_PORT $TEST_HTTP_PROXY_NTLM_PORT; do
  for _ in $(seq 50); do
    (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break
    sleep 0.1
  done
done
