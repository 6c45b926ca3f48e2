#!/bin/bash
# ./sft.sh       builds the service, starts MariaDB (src/schema.sql and the login sft/sft), the mail
#                stand-in and the host, prints the URL and the process ids, and leaves them running.
# ./sft.sh test  the same, then the tests; stops what it started, by process id.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all RUN=/tmp/sft
[ "$1" = test ] && rm -rf $RUN
mkdir -p $RUN /ManSft/WSDL /ManSft/BK
dotnet build src/SftWSDL.vbproj -v q -nologo
[ -d $RUN/db ] || mariadb-install-db --datadir=$RUN/db --user=root --auth-root-authentication-method=normal >/dev/null
mariadbd --datadir=$RUN/db --socket=$RUN/db.sock --bind-address=127.0.0.1 --port=3306 --user=root >$RUN/db.log 2>&1 &
PIDS=$!
[ "$1" = test ] && trap 'kill $PIDS' EXIT
SQL="mariadb --socket=$RUN/db.sock -uroot"
for i in $(seq 60); do $SQL -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 1; done
$SQL < src/schema.sql
$SQL -e "CREATE USER IF NOT EXISTS 'sft'@'127.0.0.1' IDENTIFIED BY 'sft'; GRANT ALL ON pdv.* TO 'sft'@'127.0.0.1'; GRANT ALL ON fac.* TO 'sft'@'127.0.0.1'"
/usr/bin/python3 -u -m smtpd -n -c DebuggingServer 127.0.0.1:2525 >$RUN/mail.log 2>&1 &
PIDS="$PIDS $!"
fastcgi-mono-server4 /applications=/:$PWD/src/ /socket=tcp:127.0.0.1:9099 >$RUN/mono.log 2>&1 &
PIDS="$PIDS $!"
nginx -p $PWD/ -c stubs/nginx.conf -g 'daemon off;' &
PIDS="$PIDS $!"
for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8099/Sft.asmx?WSDL && break; sleep 1; done
echo "Sft web service: http://127.0.0.1:8099/Sft.asmx (process ids: $PIDS)"
if [ "$1" = test ]; then
    $SQL fac < tests/invoices.sql
    SFT_MAIL_LOG=$RUN/mail.log dotnet test tests
fi
