# The SmartIMS replacement server (stubs/SmartIMSServer) on 127.0.0.1:TEST_SMARTIMS_PORT, and its
# SQL Server stand-in on 127.0.0.1:TEST_SQLSERVER_PORT, with their databases in TEST_SMARTIMS_DATA
# (each test makes the ones it logs in to).
export TEST_SMARTIMS_PORT=$((PORT_BASE + 8099)) TEST_SQLSERVER_PORT=$((PORT_BASE + 1433)) TEST_SMARTIMS_DATA=$(mktemp -d)
mono stubs/SmartIMSServer/bin/Release/net48/SmartIMSServer.exe "$TEST_SMARTIMS_PORT" "$TEST_SMARTIMS_DATA" "$TEST_SQLSERVER_PORT" \
  >"$TEST_SMARTIMS_DATA/server.log" 2>&1 &
server_pids="$server_pids $!"
for _ in $(seq 50); do
  grep -q "replacement server on" "$TEST_SMARTIMS_DATA/server.log" && break
  sleep 0.2
done
grep -q "replacement server on" "$TEST_SMARTIMS_DATA/server.log" || { cat "$TEST_SMARTIMS_DATA/server.log"; return 1; }
