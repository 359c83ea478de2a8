#!/usr/bin/env bash
# Corre o SeriesAT ou os seus testes com os stand-ins do SQL Server (ServidorSQL) e do webservice
# da AT (ServicoAT) desta pasta. Compila tudo, põe o nome do servidor da AT a apontar para esta
# máquina (/etc/hosts), arranca os dois stand-ins, faz o Mono confiar na AC do ServicoAT e:
#   bash stubs/executar.sh testes            dados novos, corre os testes (dotnet test)
#   bash stubs/executar.sh programa ARGS...  dados em stubs/dados, corre o SeriesAT com ARGS
# Os stand-ins param no fim. SQL Server: 127.0.0.1,14330, utilizador sa, password Segredo1.
# Webservice: utilizador 999999990/1, password senhaWS.
set -euo pipefail
raiz=$(cd "$(dirname "$0")/.." && pwd)
modo=${1:-}
shift || true
export MONO_IOMAP=all

dotnet build "$raiz/stubs/ServidorSQL/ServidorSQL.vbproj" -nologo -v q
dotnet build "$raiz/stubs/ServicoAT/ServicoAT.vbproj" -nologo -v q
pastas=("$raiz/src/bin/Debug/net48")
case "$modo" in
  testes)
    dotnet build "$raiz/tests/SeriesAT.Testes/SeriesAT.Testes.vbproj" -nologo -v q
    pastas+=("$raiz/tests/SeriesAT.Testes/bin/Debug/net48")
    dados=$(mktemp -d) ;;
  programa)
    dotnet build "$raiz/src/SeriesAT.vbproj" -nologo -v q
    dados="$raiz/stubs/dados" ;;
  *)
    echo "uso: bash stubs/executar.sh testes | programa ARGS..." >&2
    exit 2 ;;
esac

grep -q ' servicos.portaldasfinancas.gov.pt$' /etc/hosts || echo '127.0.0.1 servicos.portaldasfinancas.gov.pt' >> /etc/hosts

dotnet "$raiz/stubs/ServidorSQL/bin/Debug/net10.0/ServidorSQL.dll" 14330 sa Segredo1 "$dados" \
  "$raiz/src/SeriesAT.sql" "$raiz/stubs/ServidorSQL/TipoDocumento.csv" &
pids=($!)
dotnet "$raiz/stubs/ServicoAT/bin/Debug/net10.0/ServicoAT.dll" "$dados" 999999990/1 senhaWS "${pastas[@]}" &
pids+=($!)
trap 'kill "${pids[@]}" 2>/dev/null || true; [ "$modo" = testes ] && rm -rf "$dados"' EXIT
for porta in 14330 722; do
  for _ in $(seq 60); do
    (exec 3<>"/dev/tcp/127.0.0.1/$porta") 2>/dev/null && break
    sleep 0.5
  done
done
cert-sync --user "$dados/ca.crt" > /dev/null

if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1024x768x24 > /dev/null 2>&1 &
  pids+=($!)
  export DISPLAY=:99
fi

if [ "$modo" = testes ]; then
  dotnet test "$raiz/tests/SeriesAT.Testes/SeriesAT.Testes.vbproj" --no-build
else
  mono "$raiz/src/bin/Debug/net48/SeriesAT.exe" "$@"
fi
