# The local account that the SSH and FTP test servers log in: TEST_USER with TEST_PASSWORD.
export TEST_USER=${TEST_USER:-qztest} TEST_PASSWORD=${TEST_PASSWORD:-Qz-test-pass-1}
if ! id "$TEST_USER" >/dev/null 2>&1; then
  useradd -m -s /bin/bash "$TEST_USER" || return 1
fi
echo "$TEST_USER:$TEST_PASSWORD" | chpasswd || return 1
export TEST_HOME=$(getent passwd "$TEST_USER" | cut -d: -f6)
