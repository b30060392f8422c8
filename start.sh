#!/bin/sh
# Builds the client and runs it under Mono against the stand-in chat service from stubs/, which
# starts in the background and stops when the client exits. Arguments (such as --preview) go to
# the client. Without a display, Xvfb provides one.
set -e
cd "$(dirname "$0")"
dotnet build src -nologo -v q
out=src/bin/Debug/net48
port=${PRODIGY_SERVER_PORT:-7000}
python3 "$out/local_chat_server.py" --port "$port" &
server=$!
trap 'kill $server 2>/dev/null || true' EXIT
export PRODIGY_DEFAULT_SERVER_HOST=127.0.0.1 PRODIGY_DEFAULT_SERVER_TLS=0 PRODIGY_DEFAULT_SERVER_PORT="$port"
if [ -n "$DISPLAY" ]; then
    mono "$out/ProdigyCommunicatorRebuild.exe" "$@"
else
    xvfb-run -a -s "-screen 0 1280x1024x24" mono "$out/ProdigyCommunicatorRebuild.exe" "$@"
fi
