# Part of the 1-Wire stand-in (StandIn.vb). Sourced by test.sh and run.sh once the stand-in is
# built: starts two socat pty pairs (an HA7E, and an HA5 with address character B) and the
# stand-in on stubs/bus.txt, stops them when the calling script exits, and exports what the
# program and the tests need to reach them.
stubs=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
export STANDIN_DIR=${STANDIN_DIR:-/tmp/dorrodex-standin}
export STANDIN_HTTP_PORT=${STANDIN_HTTP_PORT:-8707}
export HA7NET_DISCOVERY_ADDRESS=127.0.0.1
export HA7E_PORT=$STANDIN_DIR/ha7e HA5_PORT=$STANDIN_DIR/ha5 HA5_ADDRESS=B
export SERIAL_SHIM=$stubs/bin/serialshim.so
mkdir -p "$STANDIN_DIR" "$stubs/bin"
gcc -shared -fPIC -o "$SERIAL_SHIM" "$stubs/serialshim.c" -ldl || exit 1
standin_pids=()
for pty in ha7e ha5; do
  socat "pty,raw,echo=0,link=$STANDIN_DIR/$pty" "pty,raw,echo=0,link=$STANDIN_DIR/$pty-device" &
  standin_pids+=($!)
done
sleep 1
mono "$stubs/bin/Debug/net48/StandIn.exe" "$stubs/bus.txt" "$STANDIN_HTTP_PORT" \
  "$STANDIN_DIR/ha7e-device" "$STANDIN_DIR/ha5-device,$HA5_ADDRESS" > "$STANDIN_DIR/standin.log" 2>&1 &
standin_pids+=($!)
trap 'kill "${standin_pids[@]}" 2>/dev/null' EXIT
for _ in $(seq 50); do grep -q "stand-in ready" "$STANDIN_DIR/standin.log" && break; sleep 0.2; done
