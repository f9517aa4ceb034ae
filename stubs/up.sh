# Sourced by the start and test commands: starts the stand-in server on the folder given (server.sh) and,
# when there is no display, Xvfb on :99; waits for the server and adds both process ids to $pids.
bash "$(dirname "${BASH_SOURCE[0]}")/server.sh" "$1" 2>/dev/null & pids="$pids $!"
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 & pids="$pids $!"
  export DISPLAY=:99
fi
for i in $(seq 50); do (echo > /dev/tcp/127.0.0.1/443) 2>/dev/null && break; sleep 0.2; done
