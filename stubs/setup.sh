#!/usr/bin/env bash
# Sets up this machine for NicoServTemp's stand-ins (run as root; safe to run again):
# the Debian packages that building, starting and testing need; the host names of the servers
# that stubs/nicovideo stands in for, mapped to this machine with a certificate trusted here;
# then (re)starts that stand-in on port 80 with socat passing TLS on 443 to it.
# NICO_LOGGED_IN=0 starts it logged out (its live pages then have no comment form).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
need=""
for p in mono-complete ca-certificates-mono xvfb xauth openbox curl socat openssl; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q $need
fi

hosts="live.nicovideo.jp live2.nicovideo.jp ch.nicovideo.jp com.nicovideo.jp useragent.example ch-sid.example jikkyo.tsukumijima.net"
grep -q "nicovideo stand-in" /etc/hosts || echo "127.0.0.1 $hosts # nicovideo stand-in" >> /etc/hosts

crt=/usr/local/share/ca-certificates/nicovideo-stand-in.crt
key=/etc/ssl/private/nicovideo-stand-in.key
if [ ! -f "$crt" ]; then
  san=$(printf 'DNS:%s,' $hosts)
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=nicovideo stand-in" \
    -addext "subjectAltName=${san%,}" -keyout "$key" -out "$crt"
  update-ca-certificates
fi

dotnet build -v q -c Release "$here/nicovideo" -o "$here/nicovideo/bin/out"
pkill -f "nicovideo/bin/out/nicovideo.dll" || true
login="--logged-in"
[ "${NICO_LOGGED_IN:-1}" = 0 ] && login=""
setsid nohup dotnet "$here/nicovideo/bin/out/nicovideo.dll" $login > /tmp/nicovideo-stand-in.log 2>&1 < /dev/null &
pgrep -f "OPENSSL-LISTEN:443" >/dev/null || setsid nohup socat "OPENSSL-LISTEN:443,fork,reuseaddr,cert=$crt,key=$key,verify=0" TCP:127.0.0.1:80 > /dev/null 2>&1 < /dev/null &
for i in $(seq 60); do
  curl -sf https://live.nicovideo.jp/search > /dev/null && exit 0
  sleep 1
done
echo "the nicovideo stand-in did not answer" >&2
exit 1
