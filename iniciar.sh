#!/usr/bin/env bash
# Builds, puts the test certificate in Mono's store, starts the stand-ins of stubs/ on 127.0.0.1
# (integration service :8081, SEFAZ :8082) and opens the Integrador window; the stand-ins end with it.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build IntegradorCertificado.slnx -nologo -v q
bash stubs/instalar-certificado.sh
mkdir -p execucao/integracao
[ -f execucao/integracao/clientes.txt ] || cp stubs/dados/integracao/clientes.txt execucao/integracao/
mono stubs/bin/Debug/net48/Standins.exe integracao 8081 execucao/integracao &
integracao=$!
mono stubs/bin/Debug/net48/Standins.exe sefaz 8082 stubs/dados/sefaz &
sefaz=$!
trap 'kill $integracao $sefaz' EXIT
# The program keeps utilizadores.xml, log/ and dfes/ in its working folder.
cd execucao
export LANG=pt_BR.UTF-8 MONO_IOMAP=all
programa=../002_IntegradorCertificado/src/bin/Debug/net48/IntegradorCertificado.exe
if [ -n "${DISPLAY:-}" ]; then mono "$programa"; else xvfb-run -a -s "-screen 0 1280x1024x24" mono "$programa"; fi
