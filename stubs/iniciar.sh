#!/usr/bin/env bash
# Starts the stand-in server (servidor.py) on 127.0.0.1:443 for updates.example, api.ipify.org and
# api.soporte-remoto.example: it makes a local certificate authority and the server's certificate,
# trusts the authority for Mono, maps the names to 127.0.0.1 in /etc/hosts and leaves the server
# running in the background, its files and process id in SYNONOR_DATOS (/tmp/synonor-servidor).
# It needs the module stand-in built first (dotnet build). Stop it: kill $(cat /tmp/synonor-servidor/pid)
set -eu
stubs=$(cd "$(dirname "$0")" && pwd)
datos=${SYNONOR_DATOS:-/tmp/synonor-servidor}
mkdir -p "$datos"
if [ ! -f "$datos/servidor.pem" ]; then
	openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj "/CN=SynoNor stand-in authority" \
		-keyout "$datos/ca.key" -out "$datos/ca.pem" 2>/dev/null
	openssl req -newkey rsa:2048 -nodes -subj "/CN=updates.example" \
		-keyout "$datos/servidor.key" -out "$datos/servidor.csr" 2>/dev/null
	printf 'subjectAltName=DNS:updates.example,DNS:api.ipify.org,DNS:api.soporte-remoto.example\n' > "$datos/nombres.ext"
	openssl x509 -req -in "$datos/servidor.csr" -CA "$datos/ca.pem" -CAkey "$datos/ca.key" -CAcreateserial \
		-days 365 -extfile "$datos/nombres.ext" -out "$datos/servidor.pem" 2>/dev/null
fi
cert-sync --quiet --user "$datos/ca.pem"
grep -q ' updates.example' /etc/hosts || echo '127.0.0.1 updates.example api.ipify.org api.soporte-remoto.example' >> /etc/hosts
if [ -f "$datos/pid" ] && kill -0 "$(cat "$datos/pid")" 2>/dev/null; then
	kill "$(cat "$datos/pid")"
	sleep 1
fi
python3 "$stubs/servidor.py" "$datos" "$stubs/bin/Modulo.exe" "$stubs/SynoNor.Setup.msi" > "$datos/servidor.log" 2>&1 &
echo $! > "$datos/pid"
for _ in $(seq 50); do
	if (exec 3<>/dev/tcp/127.0.0.1/443) 2>/dev/null; then
		exit 0
	fi
	sleep 0.2
done
cat "$datos/servidor.log" >&2
exit 1
