#!/usr/bin/env bash
# Starts, on 127.0.0.1, the servers that the connection tests talk to: sshd (SFTP), MariaDB behind unixODBC,
# moto_server (S3 and DynamoDB), a static web page with Chromium + ChromeDriver, and exim (SMTP with STARTTLS and AUTH);
# and sets up HTTPS for the SAP SOAP stand-in, which the tests start themselves on port 18443.
# Run as root (CI does; a person runs `sudo bash .ci/servers.sh`). Installs what is missing from Debian's packages,
# skips what already runs, waits until each server answers and prints one line per server.
# State (configs, keys, data, mailbox, logs) lives in $CI_SERVERS_DIR (default /tmp/ci-servers); $CI_SERVERS_DIR/env.sh
# holds the environment the tests need (source it, or set the same variables in the test process).
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
S=${CI_SERVERS_DIR:-/tmp/ci-servers}
mkdir -p "$S"
chmod 755 "$S"

SFTP_PORT=2222 SFTP_USER=sftpuser SFTP_PASS=SftpPass-1
DB_PORT=3307 DB_NAME=citest DB_USER=citest DB_PASS=CiTestPw-1
MOTO_PORT=5000 S3_BUCKET=ci-bucket DDB_TABLE=ci-table
WEB_PORT=8088
SMTP_PORT=587 SMTP_USER=mailer@example.test SMTP_PASS=MailPass-1
SAP_PORT=18443

up() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
wait_up() { # port name log
  for _ in $(seq 1 150); do up "$1" && return 0; sleep 0.2; done
  echo "$2 did not start on port $1; last log lines:" >&2; tail -n 20 "$3" >&2 || true; exit 1
}

# --- packages -------------------------------------------------------------------------------------------------------
pkgs="openssh-server openssh-client mariadb-server mariadb-client odbc-mariadb unixodbc chromium chromium-driver
      exim4-daemon-light ca-certificates openssl curl mono-devel ca-certificates-mono"
need=""
for p in $pkgs; do
  dpkg-query -W -f='${Status}' "$p" 2>/dev/null | grep -q "install ok installed" || need="$need $p"
done
if [ -n "$need" ]; then
  # no package may start its service: the servers below run with their own configs
  made_policy=""
  if [ ! -e /usr/sbin/policy-rc.d ]; then printf '#!/bin/sh\nexit 101\n' > /usr/sbin/policy-rc.d; chmod +x /usr/sbin/policy-rc.d; made_policy=1; fi
  apt-get update -qq
  apt-get install -y -qq $need >/dev/null
  [ -z "$made_policy" ] || rm -f /usr/sbin/policy-rc.d
fi

# --- local CA and a server certificate for localhost / 127.0.0.1, trusted by the system and by Mono ------------------
mkdir -p "$S/ca"
if [ ! -s "$S/ca/ca.crt" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=CI Servers Test CA" \
    -keyout "$S/ca/ca.key" -out "$S/ca/ca.crt" 2>/dev/null
fi
if [ ! -s "$S/ca/server.crt" ]; then
  openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" -keyout "$S/ca/server.key" -out "$S/ca/server.csr" 2>/dev/null
  # DNS:127.0.0.1 too: Mono matches the host name given to SmtpClient against DNS names only
  printf 'subjectAltName=DNS:localhost,DNS:127.0.0.1,IP:127.0.0.1\nextendedKeyUsage=serverAuth\nbasicConstraints=CA:FALSE\n' > "$S/ca/ext.cnf"
  openssl x509 -req -in "$S/ca/server.csr" -CA "$S/ca/ca.crt" -CAkey "$S/ca/ca.key" -CAcreateserial -days 3650 \
    -extfile "$S/ca/ext.cnf" -out "$S/ca/server.crt" 2>/dev/null
fi
if ! cmp -s "$S/ca/ca.crt" /usr/local/share/ca-certificates/ci-servers-ca.crt; then
  cp "$S/ca/ca.crt" /usr/local/share/ca-certificates/ci-servers-ca.crt
  update-ca-certificates >/dev/null 2>&1
  if command -v cert-sync >/dev/null; then cert-sync --quiet /etc/ssl/certs/ca-certificates.crt >/dev/null 2>&1; fi
fi

# --- SFTP: sshd with its own config on 127.0.0.1:2222 --------------------------------------------------------------
mkdir -p "$S/sftp" /run/sshd
id "$SFTP_USER" >/dev/null 2>&1 || useradd -m -s /bin/bash "$SFTP_USER"
echo "$SFTP_USER:$SFTP_PASS" | chpasswd
H=$(getent passwd "$SFTP_USER" | cut -d: -f6)
mkdir -p "$H/test/in"
[ -s "$H/test/in/hello.txt" ] || printf 'id;name\n1;alpha\n2;beta\n' > "$H/test/in/hello.txt"
chown -R "$SFTP_USER:" "$H/test"
[ -s "$S/sftp/ssh_host_ed25519_key" ] || ssh-keygen -q -t ed25519 -N "" -f "$S/sftp/ssh_host_ed25519_key"
[ -s "$S/sftp/ssh_host_rsa_key" ] || ssh-keygen -q -t rsa -b 3072 -N "" -f "$S/sftp/ssh_host_rsa_key"
# client keys, OpenSSH format: ed25519 without passphrase, RSA encrypted with the user's password as passphrase
# (the program passes its password value as the key's passphrase)
[ -s "$S/sftp/id_ed25519" ] || ssh-keygen -q -t ed25519 -N "" -C ci-ed25519 -f "$S/sftp/id_ed25519"
[ -s "$S/sftp/id_rsa_enc" ] || ssh-keygen -q -t rsa -b 3072 -N "$SFTP_PASS" -C ci-rsa -f "$S/sftp/id_rsa_enc"
# the tests read the client keys, also when they run as a user other than the one who ran this script
chmod 644 "$S/sftp/id_ed25519" "$S/sftp/id_rsa_enc"
cat "$S/sftp/id_ed25519.pub" "$S/sftp/id_rsa_enc.pub" > "$S/sftp/authorized_keys"
chmod 644 "$S/sftp/authorized_keys"
cat > "$S/sftp/sshd_config" <<EOF
ListenAddress 127.0.0.1
Port $SFTP_PORT
HostKey $S/sftp/ssh_host_ed25519_key
HostKey $S/sftp/ssh_host_rsa_key
PidFile $S/sftp/sshd.pid
AuthorizedKeysFile $S/sftp/authorized_keys
StrictModes no
UsePAM no
PasswordAuthentication yes
KbdInteractiveAuthentication no
PubkeyAuthentication yes
PermitRootLogin no
AllowUsers $SFTP_USER
Subsystem sftp internal-sftp
EOF
if ! up $SFTP_PORT; then
  /usr/sbin/sshd -f "$S/sftp/sshd_config" -E "$S/sftp/sshd.log"
  wait_up $SFTP_PORT sshd "$S/sftp/sshd.log"
fi
echo "sftp    127.0.0.1:$SFTP_PORT user=$SFTP_USER password=$SFTP_PASS keys=$S/sftp/id_ed25519,$S/sftp/id_rsa_enc folder=$H/test"

# --- ODBC: MariaDB on 127.0.0.1:3307 in sql_mode MSSQL, unixODBC driver "MariaDB Unicode" ----------------------------
D="$S/mariadb"
mkdir -p "$D"
chown mysql: "$D"
if ! up $DB_PORT; then
  if [ ! -d "$D/data/mysql" ]; then
    mariadb-install-db --no-defaults --user=mysql --datadir="$D/data" --auth-root-authentication-method=socket \
      --skip-test-db > "$D/install.log" 2>&1
  fi
  # sql_mode MSSQL: the program quotes names with [brackets] for every driver but MySQL's own (see REPORT)
  setsid nohup mariadbd --no-defaults --user=mysql --datadir="$D/data" --socket="$D/mysqld.sock" \
    --pid-file="$D/mysqld.pid" --log-error="$D/error.log" --bind-address=127.0.0.1 --port=$DB_PORT \
    --sql-mode=MSSQL --skip-name-resolve >/dev/null 2>&1 < /dev/null &
  wait_up $DB_PORT mariadb "$D/error.log"
fi
mariadb --no-defaults -uroot --socket="$D/mysqld.sock" <<EOF
CREATE DATABASE IF NOT EXISTS $DB_NAME CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS '$DB_USER'@'%' IDENTIFIED BY '$DB_PASS';
GRANT ALL ON $DB_NAME.* TO '$DB_USER'@'%';
CREATE TABLE IF NOT EXISTS $DB_NAME.items (id INT NOT NULL PRIMARY KEY, name VARCHAR(50), qty INT, price DECIMAL(10,2));
INSERT IGNORE INTO $DB_NAME.items VALUES (1, 'alpha', 10, 1.50), (2, 'beta', 20, 2.25), (3, 'gamma', 30, 3.75);
EOF
echo "odbc    127.0.0.1:$DB_PORT Driver={MariaDB Unicode};Server=127.0.0.1;Port=$DB_PORT;Database=$DB_NAME;Uid=$DB_USER;Pwd=$DB_PASS table=$DB_NAME.items"

# --- S3 and DynamoDB: moto_server on 127.0.0.1:5000 ----------------------------------------------------------------
mkdir -p "$S/moto"
if ! up $MOTO_PORT; then
  # moto comes with the machine image's Python (pyenv), not from Debian
  m=$(command -v moto_server || ls /root/.pyenv/shims/moto_server 2>/dev/null || true)
  if [ -n "$m" ]; then moto=("$m"); else moto=(python3 -m moto.server); fi
  setsid nohup "${moto[@]}" -H 127.0.0.1 -p $MOTO_PORT > "$S/moto/moto.log" 2>&1 < /dev/null &
  wait_up $MOTO_PORT moto_server "$S/moto/moto.log"
fi
aws_auth() { echo "Authorization: AWS4-HMAC-SHA256 Credential=test/20250101/us-east-1/$1/aws4_request, SignedHeaders=host, Signature=0"; }
curl -fsS -o /dev/null -X PUT -H "$(aws_auth s3)" "http://127.0.0.1:$MOTO_PORT/$S3_BUCKET"
ddb() { curl -sS -o /dev/null -w '%{http_code}' -X POST -H "$(aws_auth dynamodb)" -H "Content-Type: application/x-amz-json-1.0" \
          -H "X-Amz-Target: DynamoDB_20120810.$1" --data "$2" "http://127.0.0.1:$MOTO_PORT/"; }
code=$(ddb DescribeTable "{\"TableName\":\"$DDB_TABLE\"}")
if [ "$code" != 200 ]; then
  ddb CreateTable "{\"TableName\":\"$DDB_TABLE\",\"AttributeDefinitions\":[{\"AttributeName\":\"id\",\"AttributeType\":\"S\"}],\"KeySchema\":[{\"AttributeName\":\"id\",\"KeyType\":\"HASH\"}],\"BillingMode\":\"PAY_PER_REQUEST\"}" >/dev/null
  for r in '1 alpha 10' '2 beta 20' '3 gamma 30'; do set -- $r
    ddb PutItem "{\"TableName\":\"$DDB_TABLE\",\"Item\":{\"id\":{\"S\":\"$1\"},\"name\":{\"S\":\"$2\"},\"qty\":{\"N\":\"$3\"}}}" >/dev/null
  done
fi
echo "s3      http://127.0.0.1:$MOTO_PORT bucket=$S3_BUCKET region=us-east-1 (AWS_ENDPOINT_URL_S3)"
echo "dynamo  http://127.0.0.1:$MOTO_PORT table=$DDB_TABLE key=id(S) (AWS_ENDPOINT_URL_DYNAMODB)"

# --- Web automation: static pages on 127.0.0.1:8088, Chromium flags for ChromeDriver --------------------------------
mkdir -p "$S/web"
cat > "$S/web/index.html" <<'EOF'
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title>CI Form</title></head>
<body>
<h1 id="title">CI Form</h1>
<form id="form1" name="form1" onsubmit="document.getElementById('result').textContent = 'Hello ' + document.getElementById('username').value + ' (' + document.getElementById('color').value + ')'; return false;">
  <label for="username">Name</label> <input type="text" id="username" name="username" class="field name-field">
  <label for="password">Password</label> <input type="password" id="password" name="password" class="field">
  <select id="color" name="color"><option value="red">Red</option><option value="green">Green</option><option value="blue">Blue</option></select>
  <input type="checkbox" id="agree" name="agree"> <label for="agree">Agree</label>
  <button type="submit" id="submit" name="submit" class="btn primary">Send</button>
</form>
<div id="result" class="result"></div>
<p><a id="next" href="page2.html">Next page</a></p>
<table id="data"><tr><th>id</th><th>name</th></tr><tr><td>1</td><td>alpha</td></tr><tr><td>2</td><td>beta</td></tr></table>
</body></html>
EOF
cat > "$S/web/page2.html" <<'EOF'
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title>Page Two</title></head>
<body><h1 id="title">Page Two</h1><p id="message" class="message">Second page reached</p><a id="back" href="index.html">Back</a></body></html>
EOF
if ! up $WEB_PORT; then
  setsid nohup python3 -m http.server $WEB_PORT --bind 127.0.0.1 --directory "$S/web" > "$S/web.log" 2>&1 < /dev/null &
  wait_up $WEB_PORT http.server "$S/web.log"
fi
# Debian's /usr/bin/chromium sources /etc/chromium.d/*: flags for a headless run as root on a machine without network
cat > /etc/chromium.d/zz-ci-servers <<'EOF'
# Added by .ci/servers.sh: headless test runs (as root, no network)
export CHROMIUM_FLAGS="$CHROMIUM_FLAGS --disable-gpu --disable-dev-shm-usage --disable-quic --no-first-run --disable-background-networking --disable-component-update --disable-sync"
[ "$(id -u)" != 0 ] || export CHROMIUM_FLAGS="$CHROMIUM_FLAGS --no-sandbox"
EOF
echo "web     http://127.0.0.1:$WEB_PORT/index.html chromium=/usr/bin/chromium chromedriver=/usr/bin/chromedriver (SE_OFFLINE=true)"

# --- Email: exim on 127.0.0.1:587, STARTTLS, AUTH PLAIN/LOGIN, every message into one maildir ------------------------
M="$S/mail"
mkdir -p "$M/spool" "$M/log" "$M/Maildir/new" "$M/Maildir/cur" "$M/Maildir/tmp"
cp "$S/ca/server.crt" "$S/ca/server.key" "$M/"
chown -R Debian-exim: "$M"
chmod -R a+rX "$M/Maildir"
cat > "$M/exim.conf" <<EOF
primary_hostname = localhost
domainlist local_domains = *
local_interfaces = 127.0.0.1
daemon_smtp_ports = $SMTP_PORT
exim_user = Debian-exim
exim_group = Debian-exim
spool_directory = $M/spool
log_file_path = $M/log/%slog
pid_file_path = $M/exim.pid
tls_advertise_hosts = *
tls_certificate = $M/server.crt
tls_privatekey = $M/server.key
auth_advertise_hosts = \${if eq{\$tls_in_cipher}{}{}{*}}
acl_smtp_rcpt = acl_check_rcpt
host_lookup =
rfc1413_hosts =
message_size_limit = 50M
begin acl
acl_check_rcpt:
  accept authenticated = *
  deny message = authentication required
begin routers
everything:
  driver = accept
  transport = to_maildir
begin transports
to_maildir:
  driver = appendfile
  directory = $M/Maildir
  maildir_format
  create_directory
  user = Debian-exim
  group = Debian-exim
  mode = 0644
  directory_mode = 0755
  envelope_to_add
  return_path_add
begin retry
* * F,1m,1m
begin authenticators
plain:
  driver = plaintext
  public_name = PLAIN
  server_prompts = :
  server_condition = \${if and{{eq{\$auth2}{$SMTP_USER}}{eq{\$auth3}{$SMTP_PASS}}}}
  server_set_id = \$auth2
login:
  driver = plaintext
  public_name = LOGIN
  server_prompts = Username:: : Password::
  server_condition = \${if and{{eq{\$auth1}{$SMTP_USER}}{eq{\$auth2}{$SMTP_PASS}}}}
  server_set_id = \$auth1
EOF
chown root:root "$M/exim.conf"
chmod 644 "$M/exim.conf"
if ! up $SMTP_PORT; then
  exim4 -C "$M/exim.conf" -bd -q1m
  wait_up $SMTP_PORT exim "$M/log/mainlog"
fi
echo "smtp    127.0.0.1:$SMTP_PORT (host name localhost) STARTTLS user=$SMTP_USER password=$SMTP_PASS maildir=$M/Maildir/new"

# --- SAP SOAP stand-in (stubs/ServiceStubs, mode sap): Mono's HttpListener takes the certificate for an https
# port from ~/.config/.mono/httplistener/PORT.cer|.pvk of the user running it (so run the tests as this user);
# setup-tls.sh makes a CA and a certificate for localhost, installs them for SAP_PORT and has the system and
# Mono trust the CA. The program's client checks names against DNS names only: its URL uses localhost.
if [ ! -s "$HOME/.config/.mono/httplistener/$SAP_PORT.cer" ] || [ ! -s /usr/local/share/ca-certificates/servicestubs-test-ca.crt ]; then
  bash "$(dirname "$0")/../stubs/ServiceStubs/setup-tls.sh" "$SAP_PORT" "$S/servicestubs-tls" >/dev/null
fi
echo "sap     https://localhost:$SAP_PORT certificate for ServiceStubs.exe sap (the tests start the stand-in themselves)"

cat > "$S/env.sh" <<EOF
export AWS_ACCESS_KEY_ID=test AWS_SECRET_ACCESS_KEY=test AWS_REGION=us-east-1 AWS_DEFAULT_REGION=us-east-1
export AWS_ENDPOINT_URL_S3=http://127.0.0.1:$MOTO_PORT AWS_ENDPOINT_URL_DYNAMODB=http://127.0.0.1:$MOTO_PORT
export SE_OFFLINE=true
export CI_SERVERS_DIR=$S
EOF
