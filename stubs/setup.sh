#!/usr/bin/env bash
# Sets up this machine for NicoServTemp's stand-ins (run as root; safe to run again):
# Mono, Xvfb and the other Debian packages that building, starting and testing need.
set -euo pipefail
need=""
for p in mono-complete ca-certificates-mono xvfb xauth curl; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q $need
fi
