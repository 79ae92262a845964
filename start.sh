#!/usr/bin/env bash
# Starts WAUpload.exe (built by the README's build command) against the stand-ins in stubs/, and
# stops what it started when WAUpload ends. WA_DATA names the data folder (default: data/).
set -u
root=$(cd "$(dirname "$0")" && pwd)
data=$(mkdir -p "${WA_DATA:-$root/data}" && cd "${WA_DATA:-$root/data}" && pwd)
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait' EXIT
if [ -z "${DISPLAY:-}" ]; then
  export DISPLAY=:$((100 + RANDOM % 800))
  Xvfb "$DISPLAY" -nolisten tcp >/dev/null 2>&1 & pids+=($!)
  sleep 1
  openbox >/dev/null 2>&1 & pids+=($!)
fi
[ -f "$data/smsdb.db" ] || sqlite3 "$data/smsdb.db" < "$root/src/schema.sql"
[ -f "$data/cert.pem" ] || openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj /CN=www.gateway.example \
  -addext subjectAltName=DNS:www.gateway.example -keyout "$data/key.pem" -out "$data/cert.pem" 2>/dev/null
cp "$root/stubs/gateway.conf" "$data/"
nginx -p "$data/" -c "$data/gateway.conf" -e stderr & pids+=($!)
dotnet "$root/stubs/bin/Debug/net10.0/Stubs.dll" "$data" & pids+=($!)
for port in 21 443; do
  timeout 30 bash -c "until : 2>/dev/null </dev/tcp/127.0.0.1/$port; do sleep 0.2; done"
done
# Mono trusts the gateway stand-in's certificate for this run only.
export XDG_CONFIG_HOME=$data/xdg MONO_IOMAP=all
cert-sync --quiet --user "$data/cert.pem" >/dev/null
# db.example, docs.example and www.gateway.example are this machine, for WAUpload alone.
echo "127.0.0.1 localhost db.example docs.example www.gateway.example" > "$data/hosts"
unshare -m sh -c 'mount --bind "$0" /etc/hosts && exec mono "$1"' "$data/hosts" "$root/src/bin/Debug/net48/WAUpload.exe"
