#!/bin/bash
# bash run.sh test: instala o que falta, compila e roda os testes.
# bash run.sh start: instala o que falta, compila e inicia o gerenciador na pasta trabalho/.
set -e
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v gcc >/dev/null; then
  apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb xauth gcc
fi
export LANG=pt_BR.UTF-8
INI='C:\Ms\MisterChefNet\misterchefnet.ini'
RAIZ=$PWD
PORTA_SQL=14330 # a porta da ConexaoMDB em src/misterchefnet.ini
# Stand-in do SQL Server na porta da string de conexão do INI; termina com o script.
inicia_servidor_sql() {
  dotnet build "$RAIZ/stubs/ServidorSql/ServidorSql.vbproj"
  mono "$RAIZ/stubs/ServidorSql/bin/Debug/net48/ServidorSql.exe" $PORTA_SQL "$RAIZ/src/Status_Impressao.sql" "$1" &
  SERVIDOR=$!
  trap 'kill $SERVIDOR' EXIT
  for i in $(seq 50); do (echo > /dev/tcp/127.0.0.1/$PORTA_SQL) 2>/dev/null && break; sleep 0.2; done
}
case "$1" in
test)
  dotnet build tests/Testes.vbproj
  cd tests/bin/Debug/net48
  cp "$RAIZ/src/misterchefnet.ini" "$INI"
  rm -f teste.db && inicia_servidor_sql teste.db
  xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe Testes.dll -noshadow -parallel none
  ;;
start)
  dotnet build src/GerenciadordeImpressao.vbproj
  mkdir -p trabalho/Impressao && cd trabalho
  [ -f "$INI" ] || cp ../src/misterchefnet.ini "$INI"
  inicia_servidor_sql impressao.db
  [ -n "$DISPLAY" ] || SEM_TELA="xvfb-run -a"
  $SEM_TELA mono ../src/bin/Debug/net48/GerenciadordeImpressao.exe
  ;;
*) echo "uso: bash run.sh test|start"; exit 2 ;;
esac
