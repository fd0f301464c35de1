#!/bin/sh
# Serves the built site on 127.0.0.1:PORT with Apache 2 + mod_mono in the foreground, as root (workers run as www-data).
# Usage: start.sh PORT [SITE_DIR [RUN_DIR]]  -- SITE_DIR is the served copy; when it does not exist, src is copied there
# (default: a new temp folder). RUN_DIR takes Apache's pid file and log and mono's temporary files (default: a new temp folder).
set -e
HOST=$(cd "$(dirname "$0")" && pwd)
export PORT="$1" SITE_DIR="${2:-$(mktemp -d)/site}" RUN_DIR="${3:-$(mktemp -d)}"
[ -n "$2" ] || chmod 755 "$(dirname "$SITE_DIR")"   # mktemp's folder is its owner's alone; the workers must pass through it
[ -d "$SITE_DIR" ] || { mkdir -p "$SITE_DIR" && cp -r "$HOST/../src/." "$SITE_DIR"; }
mkdir -p "$RUN_DIR"
chown -R www-data: "$SITE_DIR" "$RUN_DIR"
echo "Serving $SITE_DIR on http://127.0.0.1:$PORT/ (logs in $RUN_DIR)"
exec apache2 -f "$HOST/apache.conf" -DFOREGROUND
