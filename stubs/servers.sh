#!/usr/bin/env bash
# Installs (apt-get) and starts the local stand-in servers on 127.0.0.1 and creates their schema:
#   MariaDB in MSSQL mode  - stands in for SQL Server (database dbo, port 13306, user emlp/emlp)
#   Firebird 3             - the Firebird history database (port 3050, user EMLP/emlp)
#   Dovecot IMAP           - the mailbox (port 10143, user emlp@localhost / emlp)
# Safe to run again: servers already answering are left as they are, the schema is created anew.
set -e
here=$(cd "$(dirname "$0")" && pwd)
src="$here/../src"
run="$here/.run"
need=""
for p in mono-complete mariadb-server odbc-mariadb unixodbc dovecot-imapd firebird3.0-server; do
	dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
	apt-get update -qq
	DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
mkdir -p "$run"

# --- MariaDB (SQL Server stand-in) ---
sock="$run/mysql.sock"
if ! mariadb -uroot -S "$sock" -e "SELECT 1" >/dev/null 2>&1; then
	if [ ! -d "$run/mysql/mysql" ]; then
		mariadb-install-db --user=root --datadir="$run/mysql" --auth-root-authentication-method=socket >/dev/null
	fi
	nohup mariadbd --user=root --datadir="$run/mysql" --socket="$sock" --port=13306 --bind-address=127.0.0.1 \
		--pid-file="$run/mysql.pid" --log-error="$run/mysql.err" --sql-mode=MSSQL,NO_BACKSLASH_ESCAPES >/dev/null 2>&1 &
	for i in $(seq 60); do mariadb -uroot -S "$sock" -e "SELECT 1" >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb -uroot -S "$sock" <<SQL
CREATE DATABASE IF NOT EXISTS dbo;
CREATE USER IF NOT EXISTS 'emlp'@'127.0.0.1' IDENTIFIED BY 'emlp';
CREATE USER IF NOT EXISTS 'emlp'@'localhost' IDENTIFIED BY 'emlp';
GRANT ALL ON dbo.* TO 'emlp'@'127.0.0.1';
GRANT ALL ON dbo.* TO 'emlp'@'localhost';
SQL
mariadb -uroot -S "$sock" dbo < "$src/Database.sql"

# --- Firebird 3 ---
fbpw=$(sed -n 's/^ISC_PASSWORD="\(.*\)"/\1/p' /etc/firebird/3.0/SYSDBA.password)
fbdb=/var/lib/firebird/3.0/data/emlp.fdb
if ! pgrep -x firebird >/dev/null; then
	mkdir -p /var/run/firebird/3.0 && chown firebird:firebird /var/run/firebird/3.0
	nohup setpriv --reuid=firebird --regid=firebird --init-groups /usr/sbin/firebird >/dev/null 2>&1 &
	for i in $(seq 30); do (echo > /dev/tcp/127.0.0.1/3050) 2>/dev/null && break; sleep 1; done
fi
rm -f "$fbdb"
{ echo "CREATE DATABASE '127.0.0.1:$fbdb' USER 'SYSDBA' PASSWORD '$fbpw';"
  echo "CREATE OR ALTER USER EMLP PASSWORD 'emlp';"
  cat "$src/Firebird.sql"
  echo "GRANT ALL ON TBEDM_EMAIL_PROFILER_HISTORY TO USER EMLP;"
  echo "COMMIT;"; } | isql-fb -q >/dev/null

# --- Dovecot IMAP ---
if ! (echo > /dev/tcp/127.0.0.1/10143) 2>/dev/null; then
	mkdir -p "$run/dovecot" "$run/mail"
	chown mail:mail "$run/mail"
	echo "emlp@localhost:{PLAIN}emlp:8:8::$run/mail/emlp" > "$run/dovecot/users"
	cat > "$run/dovecot/dovecot.conf" <<CONF
base_dir = $run/dovecot/base
state_dir = $run/dovecot/state
log_path = $run/dovecot/dovecot.log
protocols = imap
listen = 127.0.0.1
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain login
first_valid_uid = 8
mail_location = maildir:$run/mail/%u
default_internal_user = mail
default_login_user = mail
service imap-login {
  inet_listener imap {
    address = 127.0.0.1
    port = 10143
  }
  inet_listener imaps {
    port = 0
  }
}
passdb {
  driver = passwd-file
  args = $run/dovecot/users
}
userdb {
  driver = passwd-file
  args = $run/dovecot/users
}
CONF
	dovecot -c "$run/dovecot/dovecot.conf"
	for i in $(seq 30); do (echo > /dev/tcp/127.0.0.1/10143) 2>/dev/null && break; sleep 1; done
fi
echo "servers ready"
