#!/usr/bin/env bash
# Stand-in for the maker's update server. Serves this folder over HTTPS on 127.0.0.1 port 443 under
# the name updates.example, so UpdateCheckService.ManifestUrl
# (https://updates.example/Heimdall/Update/update.json) and the installer it names are reached on
# this machine. Needs root: it maps updates.example to 127.0.0.1 in /etc/hosts and adds its
# self-signed certificate for that name to the system's trust store. Running it again keeps the
# certificate and leaves a server that already listens alone.
set -euo pipefail

ROOT=$(cd "$(dirname "$0")" && pwd)
DIR=/tmp/heimdall-update-server
NAME=updates.example
TRUSTED=/usr/local/share/ca-certificates/heimdall-updates-example.crt

command -v update-ca-certificates >/dev/null || DEBIAN_FRONTEND=noninteractive apt-get install -y -qq ca-certificates >/dev/null
mkdir -p "$DIR"
if [ ! -s "$DIR/cert.pem" ]; then
	openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=$NAME" -addext "subjectAltName=DNS:$NAME" \
		-keyout "$DIR/key.pem" -out "$DIR/cert.pem" 2>/dev/null
fi
if ! cmp -s "$DIR/cert.pem" "$TRUSTED"; then
	install -D -m 644 "$DIR/cert.pem" "$TRUSTED"
	update-ca-certificates >/dev/null 2>&1
fi
grep -qE "^127\.0\.0\.1[[:space:]]+$NAME\$" /etc/hosts || echo "127.0.0.1 $NAME" >>/etc/hosts

listening() { (exec 3<>/dev/tcp/127.0.0.1/443) 2>/dev/null; }
listening && exit 0

nohup python3 -c '
import functools, http.server, ssl, sys
root, folder = sys.argv[1], sys.argv[2]
server = http.server.ThreadingHTTPServer(("127.0.0.1", 443), functools.partial(http.server.SimpleHTTPRequestHandler, directory=root))
context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.load_cert_chain(folder + "/cert.pem", folder + "/key.pem")
server.socket = context.wrap_socket(server.socket, server_side=True)
server.serve_forever()
' "$ROOT" "$DIR" >"$DIR/server.log" 2>&1 &

for _ in $(seq 50); do
	listening && exit 0
	sleep 0.1
done
echo "update server did not start, see $DIR/server.log" >&2
exit 1
