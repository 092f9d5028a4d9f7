#!/usr/bin/env bash
# Stand-in for the Emergency Broadcast server at ebs.example, which can't be had here: points
# ebs.example at this machine, makes a self-signed certificate for it that Mono trusts, and serves
# a copy of stubs/www (in /tmp/ebs-stub/www, where the tests write the control file) over HTTPS on
# port 443 with openssl s_server, in the background. Run it as root.
set -e
www=$(cd "$(dirname "$0")/www" && pwd)
mkdir -p /tmp/ebs-stub && cd /tmp/ebs-stub
grep -q ' ebs.example$' /etc/hosts || echo '127.0.0.1 ebs.example' >> /etc/hosts
if [ ! -f cert.pem ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 3650 \
    -subj "/CN=ebs.example/O=stand-in $(date +%s)" -addext "subjectAltName=DNS:ebs.example" 2>/dev/null
  cert-sync --user cert.pem >/dev/null
fi
rm -rf www && cp -r "$www" www && cd www
pkill -f 'openssl s_server -WWW -accept 443' || true
nohup openssl s_server -WWW -accept 443 -cert ../cert.pem -key ../key.pem -quiet >/dev/null 2>&1 &
for try in $(seq 50); do
  openssl s_client -connect ebs.example:443 </dev/null >/dev/null 2>&1 && exit 0
  sleep 0.2
done
exit 1
