#!/bin/bash
# Starts the installer (a Release build) against the stand-ins in stubs/, or with "test" runs the tests
# against them. It installs what is missing from Debian's packages, builds, makes the stand-in CA and
# certificate if missing, lays the tool stand-ins (netsh, wmic, SqlLocalDb) in the run's folders and the
# program stand-ins (the app, the LocalDB and VC++ installers) in the run's copy of the site, starts the
# web and SQL Server stand-ins, and ends them when it is done.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
mode=${1:-start}
run=$root/run

missing=""
for p in mono-complete ca-certificates-mono xvfb xauth gss-ntlmssp libgdiplus openssl; do
  dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"
done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi

export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
if [ "$mode" = test ]; then
  dotnet build "$root/tests/BrickTracInstaller.Tests.vbproj" -c Release -nologo -v q
else
  dotnet build "$root/src/BrickTracInstaller.vbproj" -c Release -nologo -v q
fi
standins=$root/stubs/bin/Release/net48/StandIns.exe

certs=$run/certs
if [ ! -f "$certs/site.p12" ]; then
  mkdir -p "$certs" && cd "$certs"
  openssl req -x509 -newkey rsa:2048 -nodes -keyout ca.key -out ca.crt -days 3650 -subj "/CN=BrickTrac stand-in CA" 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -keyout site.key -out site.csr -subj "/CN=updates.example" 2>/dev/null
  printf 'subjectAltName=DNS:updates.example,DNS:www.mediafire.com,DNS:script.google.com,DNS:download.microsoft.com,DNS:aka.ms\n' > site.ext
  openssl x509 -req -in site.csr -CA ca.crt -CAkey ca.key -CAcreateserial -out site.crt -days 3650 -extfile site.ext 2>/dev/null
  openssl pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -in site.crt -inkey site.key -out site.p12 -passout pass:standin
fi

# The run's folders: a test run starts from nothing, a start keeps its machine state between starts.
dir=$run/$mode
[ "$mode" = test ] && rm -rf "$dir"
mkdir -p "$dir/home" "$dir/work" "$dir/bin" "$dir/sql" "$dir/uploads"
[ -d "$dir/home/.config/.mono/new-certs" ] || HOME=$dir/home cert-sync --quiet --user "$certs/ca.crt" >/dev/null
printf 'STANDIN:%s:standin\n' "$(whoami)" > "$dir/ntlm_users"
cp "$standins" "$dir/bin/netsh"
cp "$standins" "$dir/bin/wmic"
# Mono runs a relative program path by its literal name (backslashes and all), once the same path with
# the backslashes turned into '/' is found too: the tool stands at the first, the second names it.
tool="$dir/work/C:\\Program Files (x86)\\ValviRa\\BrickTrac\\SqlLocalDb"
cp "$standins" "$tool" && chmod +x "$tool" "$dir/bin/netsh" "$dir/bin/wmic"
mkdir -p "$dir/work/C:/Program Files (x86)/ValviRa/BrickTrac"
ln -sf "$tool" "$dir/work/C:/Program Files (x86)/ValviRa/BrickTrac/SqlLocalDb"
# Mono starts "C:\Program Files (x86)\ValviRa\BrickTrac\BrickTrac.exe" without its drive letter, at the
# root: a link there names the app file that Install lays in the working folder.
mkdir -p "/Program Files (x86)/ValviRa/BrickTrac"
ln -sfn "$dir/work/C:\\Program Files (x86)\\ValviRa\\BrickTrac\\BrickTrac.exe" "/Program Files (x86)/ValviRa/BrickTrac/BrickTrac.exe"
# The site the web stand-in serves: stubs/site with the program stand-ins laid in at their links.
rm -rf "$dir/site" && cp -r "$root/stubs/site" "$dir/site"
for link in updates.example/files/BrickTrac.exe aka.ms/vs/16/release/vc_redist.x86.exe aka.ms/vs/16/release/vc_redist.x64.exe \
            download.microsoft.com/download/3/8/d/38de7036-2433-4207-8eae-06e247e17b25/SqlLocalDB.msi; do
  mkdir -p "$dir/site/$(dirname "$link")" && cp "$standins" "$dir/site/$link"
done

mono "$standins" web "$dir/site" "$dir/uploads" "$certs/site.p12" 3128 > "$dir/web.log" 2>&1 &
web=$!
mono "$standins" sql "$dir/sql" 1433 > "$dir/sql.log" 2>&1 &
sql=$!
trap 'kill $web $sql 2>/dev/null || true' EXIT
for port in 3128 1433; do
  for _ in $(seq 100); do (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.1; done
done

export HOME=$dir/home PATH=$dir/bin:$PATH NTLM_USER_FILE=$dir/ntlm_users LANG=en_US.UTF-8
export http_proxy=http://127.0.0.1:3128 https_proxy=http://127.0.0.1:3128 STANDIN_OPENED=$dir/opened.txt STANDIN_WORK=$dir/work
display=()
[ -n "${DISPLAY:-}" ] || display=(xvfb-run -a -s "-screen 0 1024x768x24")
cd "$dir/work"
if [ "$mode" = test ]; then
  "${display[@]}" dotnet test "$root/tests/BrickTracInstaller.Tests.vbproj" -c Release --no-build -nologo "${@:2}"
else
  "${display[@]}" mono "$root/src/bin/Release/net48/BrickTracInstaller.exe"
fi
