#!/usr/bin/env bash
# Builds the solution from nothing and runs every test, with the stand-ins started for the run.
set -euo pipefail
cd "$(dirname "$0")/.."
scripts/services.sh start
trap 'scripts/services.sh stop' EXIT
export MONO_IOMAP=all
dotnet test KHBlobUploader.sln -m:1 "$@"
