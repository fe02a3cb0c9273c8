#!/usr/bin/env bash
# Installs what the build, the tests and the stand-ins need: Mono, PostgreSQL, gcc and Azurite.
set -euo pipefail
cd "$(dirname "$0")/.."
export DEBIAN_FRONTEND=noninteractive
apt-get update
apt-get install -y mono-complete postgresql gcc
npm install --no-audit --no-fund
