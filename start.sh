#!/bin/bash
# Starts the program: builds it (incrementally), starts the SQL Server stand-in (stubs/SqlServer)
# with the schema and a sample data set whose readings lie inside each page's default range, then
# fastcgi-mono-server4 behind nginx on 127.0.0.1:8080 serving the repository root, and prints each
# page's address. Ctrl+C stops what it started.
# test.sh runs it with WEB_ROOT (the application with a web.config of its own ports), HTTP_PORT
# and DATA (the data scripts to load; empty for the schema alone).
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
WEB_ROOT=${WEB_ROOT:-$ROOT}
HTTP_PORT=${HTTP_PORT:-8080}
SQL_PORT=$(grep -o '127\.0\.0\.1,[0-9]*' "$WEB_ROOT/web.config" | head -1 | cut -d, -f2)
RUN=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$RUN"' EXIT
trap 'exit 0' INT TERM

dotnet build "$ROOT/App.slnx" --nologo -v q -clp:ErrorsOnly >&2

if [ -z "${DATA+set}" ]; then
    # Readings every 10 minutes over the last three hours: freezer devices 1 and 5, UPS batteries 20 to 23.
    DATA="$ROOT/db/SampleData.sql $RUN/readings.sql"
    for m in $(seq 0 10 170); do
        t=$(date -d "-$m minutes" '+%Y-%m-%d %H:%M:%S.000')
        for d in 1 5; do
            echo "INSERT INTO WTRReadings_EngValue VALUES ($d, '$t', $((d + 6)).$((m % 7)), 12.$((m % 5)), 0, $((m / 10 % 2)), -7$((d + m % 3)).5);"
            echo "INSERT INTO WTRReadings VALUES ($d, '$t', 8$((m % 7)), 12$((m % 5)), 0, $((m / 10 % 2)), -7$((d + m % 3))5);"
            echo "INSERT INTO Readings_EngValue VALUES ($d, '$t', 8.$((m % 7)));"
            echo "INSERT INTO Readings VALUES ($d, '$t', 8$((m % 7)));"
        done
        for n in 20 21 22 23; do
            echo "INSERT INTO WTRReadings VALUES ($n, '$t', 13.$((n + m % 4)), 2$((n % 4)).5, 0.0$((n % 5 + 2)), 0, 0);"
            echo "INSERT INTO Readings VALUES ($n, '$t', 13.$((n + m % 4)));"
        done
    done > "$RUN/readings.sql"
fi

export MONO_IOMAP=all MONO_EVENTLOG_TYPE=local:$WEB_ROOT/eventlog
mono "$ROOT/stubs/SqlServer/bin/SqlServer.exe" "$SQL_PORT" "$ROOT/db/Schema.sql" $DATA &
fastcgi-mono-server4 /applications=/:"$WEB_ROOT" /socket=tcp:127.0.0.1:$((HTTP_PORT + 1)) /printlog=false &
cat > "$RUN/nginx.conf" <<CONF
daemon off;
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN/body; fastcgi_temp_path $RUN/fastcgi; proxy_temp_path $RUN/proxy;
    uwsgi_temp_path $RUN/uwsgi; scgi_temp_path $RUN/scgi;
    server {
        listen 127.0.0.1:$HTTP_PORT;
        root $WEB_ROOT;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$((HTTP_PORT + 1));
        }
    }
}
CONF
nginx -e "$RUN/nginx.log" -c "$RUN/nginx.conf" &

for page in 004_part/src/Default.aspx 004_part/src/Default_UPS.aspx 004_part/src/AlarmReset.aspx \
    004_part/src/New_readings.aspx 002_part/src/Graph_Freezer.aspx 003_part/src/Graph_UPS_Latest.aspx \
    003_part/src/Diagnostic.aspx 001_part/src/BatteryStatusReport.aspx; do
    echo "http://127.0.0.1:$HTTP_PORT/$page"
done
wait
