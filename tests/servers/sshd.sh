# Debian's OpenSSH sshd on 127.0.0.1 at PORT_BASE+22, with its own configuration, host keys
# (RSA and DSA) and authorized client keys in a temporary folder; password and public key
# logins for TEST_USER, the sftp subsystem, the SHA-1-era algorithms that the code names
# enabled beside the defaults, and a small RekeyLimit so that large transfers change keys.
# Exports TEST_SSH_PORT, TEST_SSH_KEY and TEST_SSH_DSA_KEY (unencrypted PEM private keys that
# the server accepts), TEST_SSH_HOSTKEY_FINGERPRINT (MD5 of the RSA host key, "xx:xx:...")
# and TEST_SSH_LOG.
export TEST_SSH_PORT=$((PORT_BASE + 22))
sshd_dir=$(mktemp -d /tmp/qz-sshd.XXXXXX) || return 1
chmod 755 "$sshd_dir"
mkdir -p /run/sshd
ssh-keygen -q -t rsa -b 2048 -N '' -f "$sshd_dir/ssh_host_rsa_key" || return 1
ssh-keygen -q -t dsa -N '' -f "$sshd_dir/ssh_host_dsa_key" || return 1
ssh-keygen -q -t rsa -b 2048 -m PEM -N '' -C qztest-rsa -f "$sshd_dir/id_rsa" || return 1
ssh-keygen -q -t dsa -m PEM -N '' -C qztest-dsa -f "$sshd_dir/id_dsa" || return 1
cat "$sshd_dir/id_rsa.pub" "$sshd_dir/id_dsa.pub" > "$sshd_dir/authorized_keys"
chmod 644 "$sshd_dir/authorized_keys"
echo "Quatezo test server" > "$sshd_dir/banner"
cat > "$sshd_dir/sshd_config" <<CONFIG
Port $TEST_SSH_PORT
ListenAddress 127.0.0.1
HostKey $sshd_dir/ssh_host_rsa_key
HostKey $sshd_dir/ssh_host_dsa_key
PidFile $sshd_dir/sshd.pid
AuthorizedKeysFile $sshd_dir/authorized_keys
StrictModes no
UsePAM no
PasswordAuthentication yes
PubkeyAuthentication yes
KbdInteractiveAuthentication no
AllowTcpForwarding yes
UseDNS no
PrintMotd no
Banner $sshd_dir/banner
Subsystem sftp internal-sftp
KexAlgorithms +diffie-hellman-group1-sha1,diffie-hellman-group14-sha1,diffie-hellman-group-exchange-sha1
HostKeyAlgorithms +ssh-rsa,ssh-dss
PubkeyAcceptedAlgorithms +ssh-rsa,ssh-dss
Ciphers +aes128-cbc,aes192-cbc,aes256-cbc,3des-cbc
MACs +hmac-sha1,hmac-md5
RekeyLimit 1M
CONFIG
export TEST_SSH_KEY="$sshd_dir/id_rsa" TEST_SSH_DSA_KEY="$sshd_dir/id_dsa" TEST_SSH_LOG="$sshd_dir/sshd.log"
export TEST_SSH_HOSTKEY_FINGERPRINT=$(ssh-keygen -l -E md5 -f "$sshd_dir/ssh_host_rsa_key.pub" | awk '{print $2}' | sed 's/^MD5://')
/usr/sbin/sshd -D -f "$sshd_dir/sshd_config" -E "$TEST_SSH_LOG" &
server_pids="$server_pids $!"
for _ in $(seq 50); do
  (exec 3<>/dev/tcp/127.0.0.1/$TEST_SSH_PORT) 2>/dev/null && break
  sleep 0.1
done
