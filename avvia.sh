#!/usr/bin/env bash
# Starts MonitorPC together with the stand-in server of stubs/ServerServizi (licence service,
# public-IP services, ipinfo.io and the threat lists served from a folder), on a loopback port,
# under Xvfb where there is no display. The stand-in stops when the program ends.
#   ELENCHI_SERVITI  folder served as <host>/<path> (e.g. feodotracker.abuse.ch/downloads/ipblocklist.txt)
#   PORTA_SERVIZI    loopback port of the stand-in (default 8765)
set -euo pipefail
cd "$(dirname "$0")"
dotnet build MonitorPC.slnx -nologo -v q >/dev/null
porta=${PORTA_SERVIZI:-8765}
servita=${ELENCHI_SERVITI:-$(mktemp -d)}
mono stubs/ServerServizi/bin/Debug/net48/ServerServizi.exe "http://127.0.0.1:$porta/" "$servita" &
server=$!
trap 'kill $server 2>/dev/null' EXIT
export SOLLAZO_LICENZE_URL="http://127.0.0.1:$porta" MONITORPC_SERVIZI_URL="http://127.0.0.1:$porta"
# stubs/explorer stands in for Windows Explorer, which "Apri la cartella del programma" starts.
export PATH="$PWD/stubs/explorer:$PATH"
if [ -n "${DISPLAY:-}" ]; then
  mono src/bin/Debug/net48/MonitorPC.exe "$@"
else
  xvfb-run -a mono src/bin/Debug/net48/MonitorPC.exe "$@"
fi
