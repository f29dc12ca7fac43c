#!/bin/bash
# Starts the site as ./start.sh does, then runs the tests against it.
set -e
cd "$(dirname "$0")"
export PORT=${PORT:-8080}
export SITE_URL=http://127.0.0.1:$PORT SITE_DIR=$(pwd)/.site
./start.sh
dotnet test tests/Tests.vbproj
