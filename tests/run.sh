#!/usr/bin/env bash
# Installs what the tests need (Debian), builds everything, starts the SQL Server stand-in, FTP,
# SMTP and Xvfb on this machine, makes the test certificates in a HOME of the run's own, runs the
# tests under Mono and stops what it started.
set -eu
cd "$(dirname "$0")/.."
top=$PWD
packages="mono-complete xvfb xauth python3-pyftpdlib python3-aiosmtpd libsqlite3-0 openssl faketime"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $packages >/dev/null
fi
dotnet build tests/GarlaRen.Tests.vbproj -nologo -v q
xunit=$(ls "$HOME"/.nuget/packages/xunit.runner.console/*/tools/net48/xunit.console.exe | tail -1)
run=$(mktemp -d)
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; rm -rf "$run"' EXIT

# Certificates: two tax codes and one expired certificate, in Mono's store under the run's HOME.
export HOME=$run/home
mkdir -p "$HOME"
cert() { # name taxcode days [faketime]
  for _ in 1 2 3 4 5; do
    ${4:+faketime "$4"} openssl req -x509 -newkey rsa:2048 -nodes -keyout "$run/$1.key" -out "$run/$1.crt" \
      -subj "/UID=MST:$2/CN=Test $1" -days "$3" 2>/dev/null
    openssl pkcs12 -export -in "$run/$1.crt" -inkey "$run/$1.key" -out "$run/$1.pfx" -passout pass:test \
      -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
    certmgr -add -c -p test My "$run/$1.pfx" >/dev/null
    mono tests/bin/Debug/net48/GarlaRen.Tests.exe "$2" && return
  done
  return 1
}
cert seller 0101234567 365
cert buyer 0309876543 365
cert expired 0311112222 30 2020-01-01

# Servers, on 127.0.0.1 only.
export GARLAREN_SQL="127.0.0.1,14330" GARLAREN_FTP="ftp://127.0.0.1:2121" GARLAREN_SMTP_PORT=2525
export GARLAREN_FTP_ROOT=$run/ftp GARLAREN_MAIL_DIR=$run/mail
mkdir -p "$GARLAREN_FTP_ROOT" "$run/sql" "$GARLAREN_MAIL_DIR"/{cur,new,tmp}
mono stubs/SqlServer/bin/SqlServer.exe 14330 "$run/sql" > "$run/sql.log" 2>&1 & pids+=($!)
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -d "$GARLAREN_FTP_ROOT" -u garla -P garla -w > "$run/ftp.log" 2>&1 & pids+=($!)
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$GARLAREN_MAIL_DIR" > "$run/smtp.log" 2>&1 & pids+=($!)
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :97 -screen 0 1280x1024x24 > /dev/null 2>&1 & pids+=($!)
  export DISPLAY=:97
fi
for port in 14330 2121 2525; do
  for _ in $(seq 50); do (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done

export MONO_IOMAP=all
cd tests/bin/Debug/net48
set +e
timeout 1500 mono "$xunit" GarlaRen.Tests.exe -noappdomain -parallel none -xml "$run/results.xml" "$@"
rc=$?
set -e
total=$(grep -o 'total="[0-9]*"' "$run/results.xml" | head -1 | tr -dc 0-9)
failed=$(grep -o 'failed="[0-9]*"' "$run/results.xml" | head -1 | tr -dc 0-9)
echo "$((total - failed)) passed, $failed failed"
exit $rc
