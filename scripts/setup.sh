#!/usr/bin/env bash
# Sourced by test.sh and start.sh: installs what is missing, points novaquest.example at this
# machine with a trusted certificate, gives Mono's registry the .NET 4.8 release value, builds
# the launcher and the stand-ins, and starts the stand-in site on 127.0.0.1 (ports 80 and 443).
set -e
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
BUILD=$ROOT/build
export MONO_IOMAP=all SITE_ROOT=${SITE_ROOT:-$BUILD/www} GAMES=$BUILD/games PATH=$BUILD/path:$PATH

dpkg -s mono-devel ca-certificates-mono xvfb xdotool openssl >/dev/null 2>&1 || {
  apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel ca-certificates-mono xvfb xdotool openssl; }
grep -q " novaquest.example" /etc/hosts || echo "127.0.0.1 novaquest.example" >> /etc/hosts
mkdir -p "$SITE_ROOT" "$BUILD/path"
CERT=/usr/local/share/novaquest   # one certificate for the machine, trusted once
if [ ! -f /usr/local/share/ca-certificates/novaquest.crt ] || [ ! -f "$CERT/site.pfx" ]; then
  mkdir -p "$CERT"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=novaquest.example" \
    -addext "subjectAltName=DNS:novaquest.example" -keyout "$CERT/site.key" -out "$CERT/site.crt" 2> /dev/null
  openssl pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass: \
    -inkey "$CERT/site.key" -in "$CERT/site.crt" -out "$CERT/site.pfx"
  cp "$CERT/site.crt" /usr/local/share/ca-certificates/novaquest.crt
  update-ca-certificates --fresh > /dev/null
fi
key="/etc/mono/registry/LocalMachine/software/microsoft/net framework setup/ndp/v4/full"
[ -f "$key/values.xml" ] || { mkdir -p "$key"; echo '<values><value name="Release" type="int">528040</value></values>' > "$key/values.xml"; }

dotnet build "$ROOT/src/Launcher.vbproj" -v q -nologo -clp:NoSummary
for project in Site Cmd; do dotnet build "$ROOT/stubs/$project" -v q -nologo -clp:NoSummary -o "$BUILD/$project"; done
install -m 755 "$BUILD/Cmd/cmd.exe" "$BUILD/path/cmd"
for version in 1.0.0.1 1.0.0.2 1.0.0.3; do
  [ -f "$GAMES/$version/Nova Quest.exe" ] || dotnet build "$ROOT/stubs/Game" -v q -nologo -clp:NoSummary -p:Version=$version -o "$GAMES/$version"
done
# The next launcher version, for the self-update: the same sources built as 1.0.0.1.
rm -rf "$BUILD/next" && mkdir -p "$BUILD/next" && cp -r "$ROOT/src" "$ROOT/stubs" "$BUILD/next/"
find "$BUILD/next" -name bin -o -name obj | xargs rm -rf
dotnet build "$BUILD/next/src/Launcher.vbproj" -v q -nologo -clp:NoSummary -p:Version=1.0.0.1 -o "$BUILD/launcher-next"
LAUNCHER=$ROOT/src/bin/Debug/net48/Launcher.exe

pkill -f "Site.exe serve" || true
mono "$BUILD/Site/Site.exe" serve "$SITE_ROOT" "$CERT/site.pfx" > "$BUILD/site.log" 2>&1 &
SITE_PID=$!
for i in $(seq 100); do (exec 3<> /dev/tcp/127.0.0.1/80) 2> /dev/null && break; sleep 0.1; done
[ -f "$SITE_ROOT/server.uptime" ] || printf '1\r\n' > "$SITE_ROOT/server.uptime"

# A new Xvfb screen, the first free one from :90.
start_xvfb() {
  local screen=90
  while [ -e /tmp/.X$screen-lock ]; do screen=$((screen + 1)); done
  Xvfb :$screen -screen 0 1024x768x24 > /dev/null 2>&1 & XVFB_PID=$!
  export DISPLAY=:$screen
  sleep 1
}
