#!/usr/bin/env bash
# Builds Quitter and WebStub, then starts Quitter with its stand-ins: WebStub on 127.0.0.1 as the
# HTTP proxy (shortener APIs and the update server, files from stubs/www) and the Twitter
# stand-in's data in a copy of stubs/twitter.xml (run/twitter.xml, kept between starts).
set -e
cd "$(dirname "$0")"
dotnet build -v q -nologo src/Quitter.vbproj
dotnet build -v q -nologo stubs/WebStub/WebStub.vbproj
mkdir -p run
[ -f run/twitter.xml ] || cp stubs/twitter.xml run/twitter.xml
PORT=${PORT:-8765}
mono stubs/WebStub/bin/Debug/net48/WebStub.exe "$PORT" stubs/www &
WEBSTUB=$!
trap 'kill $WEBSTUB' EXIT
http_proxy=http://127.0.0.1:$PORT TWITTER_DATA=$PWD/run/twitter.xml MONO_IOMAP=all mono src/bin/Debug/net48/Quitter.exe
