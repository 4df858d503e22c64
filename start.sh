#!/bin/sh
# Builds everything and serves the site and the calendar example on 127.0.0.1 at the port given,
# else at $PORT, else at 8080.
set -e
root=$(cd "$(dirname "$0")" && pwd)
"$root/build.sh"
exec "$root/scripts/serve.sh" "${1:-${PORT:-8080}}"
