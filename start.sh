#!/usr/bin/env bash
# Builds Quitter and WebStub, then starts Quitter with its stand-ins: WebStub on 127.0.0.1 as the
# HTTP proxy (shortener APIs and the HTTPS update server, files from stubs/www; its certificate is
# trusted in a Mono store of run/config alone) and the Twitter stand-in's data in a copy of
# stubs/twitter.xml (run/twitter.xml, kept between starts).
set -e
cd "$(dirname "$0")"
dotnet build -v q -nologo src/Quitter.vbproj
dotnet build -v q -nologo stubs/WebStub/WebStub.vbproj
mkdir -p run
[ -f run/twitter.xml ] || cp stubs/twitter.xml run/twitter.xml
PORT=${PORT:-8765}
rm -rf run/webstub.pem run/config
mono stubs/WebStub/bin/Debug/net48/WebStub.exe "$PORT" stubs/www run/webstub.pem &
WEBSTUB=$!
trap 'kill $WEBSTUB' EXIT
until [ -s run/webstub.pem ]; do kill -0 $WEBSTUB; sleep 0.2; done
export XDG_CONFIG_HOME=$PWD/run/config
cert-sync --quiet --user run/webstub.pem
http_proxy=http://127.0.0.1:$PORT TWITTER_DATA=$PWD/run/twitter.xml MONO_IOMAP=all mono src/bin/Debug/net48/Quitter.exe
