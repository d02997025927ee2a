#!/usr/bin/env bash
# Starts the application: PostgreSQL, the SQL Server stand-in with the schema loaded (database
# "achievements", kept between starts), fastcgi-mono-server4 and nginx on 127.0.0.1:${WEB_PORT:-8080}.
# Ctrl-C stops what it started.
set -u
. "$(dirname "$0")/services.sh"
trap stop_all EXIT
need web && start_pg && build && make_db achievements && start_tds achievements && start_web || exit 1
echo "Milestone Query: http://127.0.0.1:$WEB_PORT/MilestoneQuery.aspx"
while sleep 3600; do :; done
