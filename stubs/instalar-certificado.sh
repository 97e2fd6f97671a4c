#!/usr/bin/env bash
# Põe o certificado de teste (stand-in do certificado A1 do cliente) no repositório CurrentUser "My" do Mono.
# X509Store(StoreLocation.CurrentUser) lê ~/.config/.mono/certs/MY e certmgr grava em .../My: liga MY a My.
set -euo pipefail
pfx="$(cd "$(dirname "$0")" && pwd)/certificado-teste.pfx"
certs="$HOME/.config/.mono/certs"
sujeito="EMPRESA TESTE LTDA:12345678000195"
# (a lista vai para uma variável: com grep -q no pipe o certmgr morre ao escrever)
if [[ "$(certmgr -list -c My 2>/dev/null || true)" != *"$sujeito"* ]]; then
  certmgr -add -c -p 1234 My "$pfx" >/dev/null
fi
mkdir -p "$certs/My"
if [ ! -e "$certs/MY" ]; then ln -s My "$certs/MY"; fi
[[ "$(certmgr -list -c My)" == *"$sujeito"* ]] && echo "certificado de teste instalado em $certs/My"
