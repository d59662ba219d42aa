#!/bin/bash
# bash run.sh test: instala o que falta, compila e roda os testes.
# bash run.sh start: instala o que falta, compila e inicia o gerenciador na pasta trabalho/.
set -e
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
  apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb xauth
fi
export LANG=pt_BR.UTF-8
INI='C:\Ms\MisterChefNet\misterchefnet.ini'
case "$1" in
test)
  dotnet build tests/Testes.vbproj
  cd tests/bin/Debug/net48
  cp ../../../../src/misterchefnet.ini "$INI"
  xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe Testes.dll -noshadow -parallel none
  ;;
start)
  dotnet build src/GerenciadordeImpressao.vbproj
  mkdir -p trabalho/Impressao && cd trabalho
  [ -f "$INI" ] || cp ../src/misterchefnet.ini "$INI"
  [ -n "$DISPLAY" ] || SEM_TELA="xvfb-run -a"
  $SEM_TELA mono ../src/bin/Debug/net48/GerenciadordeImpressao.exe
  ;;
*) echo "uso: bash run.sh test|start"; exit 2 ;;
esac
