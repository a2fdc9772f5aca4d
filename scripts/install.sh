#!/usr/bin/env bash
# Installs, from Debian's packages, what the build, the tests and the page need: Mono (which runs
# the net48 build and its tests), PostgreSQL, and fastcgi-mono-server4 behind nginx.
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
apt-get update -qq
apt-get install -y -qq mono-complete postgresql mono-fastcgi-server4 nginx curl >/dev/null
