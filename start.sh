#!/bin/bash
# Builds the service and starts what it runs on: PostgreSQL (loading db/), the stand-ins in stubs/,
# fastcgi-mono-server4 and nginx. Prints the service URL. Stop it all with: bash start.sh stop
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=$ROOT/run
export MONO_IOMAP=all

stop() {
    for p in nginx fastcgi sqlserver imageupload; do
        [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null || true
        rm -f "$RUN/$p.pid"
    done
    sleep 1
}
if [ "$1" = stop ]; then stop; exit 0; fi
stop
mkdir -p "$RUN" /tmp/target-backup   # the second is Web.config's Default_DB_Packup_Path

dotnet build "$ROOT/src/CALLAVELTARGETBSWebService.vbproj" -nologo -v q -clp:NoSummary

# PostgreSQL (Debian's cluster 15/main): a fresh TARGET database with db/ loaded in order
pg_ctlcluster 15 main start 2>/dev/null || pg_ctlcluster 15 main status >/dev/null
runuser -u postgres -- psql -qc "DO \$\$BEGIN IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'target') THEN CREATE ROLE target LOGIN PASSWORD 'target'; END IF; END\$\$;"
runuser -u postgres -- dropdb --if-exists --force TARGET
runuser -u postgres -- createdb -O target TARGET
for db in BHouse OtherDB; do   # the BHouse and the other database of job A8
    runuser -u postgres -- psql -lqt | cut -d'|' -f1 | grep -qw "$db" || runuser -u postgres -- createdb -O target "$db"
done
for f in "$ROOT"/db/*.sql; do
    PGPASSWORD=target psql -h 127.0.0.1 -U target -d TARGET -q -v ON_ERROR_STOP=1 -f "$f" >/dev/null
done

# SQL Server stand-in (stubs/SqlServer): TDS on 127.0.0.1:1433, the work done by PostgreSQL
dotnet build "$ROOT/stubs/SqlServer/SqlServer.vbproj" -nologo -v q -clp:NoSummary
dotnet "$ROOT/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" >"$RUN/sqlserver.log" 2>&1 &
echo $! >"$RUN/sqlserver.pid"
for i in $(seq 1 50); do (echo >/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
(echo >/dev/tcp/127.0.0.1/1433) 2>/dev/null

# Product image stand-in (stubs/ImageUpload): stores the photos ProductDetailsSave posts, under run/images/<id>
dotnet build "$ROOT/stubs/ImageUpload/ImageUpload.vbproj" -nologo -v q -clp:NoSummary
dotnet "$ROOT/stubs/ImageUpload/bin/Debug/net10.0/ImageUpload.dll" "$RUN/images" >"$RUN/imageupload.log" 2>&1 &
echo $! >"$RUN/imageupload.pid"

# ASP.NET on Mono behind nginx
fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:9000 >"$RUN/fastcgi.log" 2>&1 &
echo $! >"$RUN/fastcgi.pid"
sed -e "s#RUN#$RUN#g" -e "s#SRC#$ROOT/src#g" "$ROOT/conf/nginx.conf" >"$RUN/nginx.conf"
nginx -c "$RUN/nginx.conf"

URL=http://127.0.0.1:8080/WovenService.asmx
for i in $(seq 1 60); do
    curl -sf "$URL?wsdl" -o /dev/null && break
    sleep 1
done
curl -sf "$URL?wsdl" -o /dev/null
echo "Service: $URL"
