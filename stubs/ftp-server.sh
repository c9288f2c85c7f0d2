#!/usr/bin/env bash
# The FTP server for PelbeTor's tests and example: Debian's real vsftpd, not a stand-in. Installs it
# when missing and (re)starts it in the background on localhost:2121, with anonymous login, the
# writable folders /pub and /pub/other, passive and active data connections, and explicit TLS
# (not forced) with a self-signed certificate for "localhost" made trusted for Mono.
set -e
root=/srv/pelbetor-ftp etc=/etc/pelbetor-ftp
[ -x /usr/sbin/vsftpd ] || { apt-get update -qq; DEBIAN_FRONTEND=noninteractive apt-get install -y -qq vsftpd; }
mkdir -p $root/pub/other $etc
chmod 755 $root && chmod 777 $root/pub $root/pub/other
if [ ! -f $etc/cert.pem ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=localhost -addext subjectAltName=DNS:localhost \
    -keyout $etc/key.pem -out $etc/cert.pem 2>/dev/null
  cp $etc/cert.pem /usr/local/share/ca-certificates/pelbetor-ftp.crt
  update-ca-certificates >/dev/null 2>&1 && cert-sync --quiet /etc/ssl/certs/ca-certificates.crt
fi
cat > $etc/vsftpd.conf <<CONF
listen=YES
listen_address=127.0.0.1
listen_port=2121
background=YES
seccomp_sandbox=NO
local_enable=NO
anonymous_enable=YES
no_anon_password=YES
anon_root=$root
write_enable=YES
anon_mkdir_write_enable=YES
anon_other_write_enable=YES
pasv_enable=YES
port_enable=YES
ssl_enable=YES
allow_anon_ssl=YES
force_local_logins_ssl=NO
force_local_data_ssl=NO
require_ssl_reuse=NO
ssl_ciphers=HIGH
rsa_cert_file=$etc/cert.pem
rsa_private_key_file=$etc/key.pem
CONF
pkill -f "vsftpd $etc/vsftpd.conf" && sleep 1 || true
/usr/sbin/vsftpd $etc/vsftpd.conf
for i in $(seq 50); do (echo >/dev/tcp/127.0.0.1/2121) 2>/dev/null && exit 0; sleep 0.1; done
echo "vsftpd did not start" >&2; exit 1
