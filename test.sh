#!/usr/bin/env bash
# Installa da Debian cio' che manca, avvia i server che servono ai test, compila ed esegue tutti i test.
set -euo pipefail
cd "$(dirname "$0")"

pacchetti=(mono-devel libmono-system-windows-forms4.0-cil libmono-system-data4.0-cil xvfb xauth python3-aiosmtpd sqlite3)
mancanti=()
for p in "${pacchetti[@]}"; do
  dpkg-query -W -f='${Status}' "$p" 2>/dev/null | grep -q "ok installed" || mancanti+=("$p")
done
if [ ${#mancanti[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${mancanti[@]}" >/dev/null
fi

dotnet build BackEnd.slnx -v q -nologo

dati=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$dati"' EXIT
export SMTP_PORT=2525 SMTP_MAILDIR="$dati/posta"
export SQL_PORT=14330 SQL_DATI="$dati/cataloghi"
mkdir "$SQL_DATI"
dotnet run --no-build --project stubs/SqlServer -- $SQL_PORT "$SQL_DATI" &
export BACKOFFICE_PORT=18080 BACKOFFICE_DATI="$dati/ricevuti"
mkdir "$BACKOFFICE_DATI"
dotnet run --no-build --project stubs/BackOffice -- $BACKOFFICE_PORT "$BACKOFFICE_DATI" &
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:$SMTP_PORT -c aiosmtpd.handlers.Mailbox "$SMTP_MAILDIR" &

attendi() { for _ in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null && return; sleep 0.2; done; echo "porta $1 chiusa" >&2; exit 1; }
attendi $SMTP_PORT
attendi $SQL_PORT
attendi $BACKOFFICE_PORT

# Con -noreset Xvfb non si riavvia quando un client chiude: senza, l'apertura del display nei test falliva a volte.
xvfb-run -a -s "-screen 0 1024x768x24 -noreset" dotnet test BackEnd.slnx --no-build -nologo
