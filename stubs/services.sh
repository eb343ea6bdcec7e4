#!/usr/bin/env bash
# Stand-ins for the outside servers: MariaDB in MSSQL mode for SQL Server, and Debian's pyftpdlib
# for Splio's and PrestaShop's FTP servers, serving $FTP_DIR. Names come from src/SplioExport.xml.
# Run from the project's root, as root; running it again does no harm.
set -e
FTP_DIR=/tmp/splio-ftp
cfg=src/SplioExport.xml
val() { sed -n "s:.*<$1>\(.*\)</$1>.*:\1:p" "$cfg" | head -1; }
cx() { val ConnectionString | tr ';' '\n' | sed -n "s/^$1=//p"; }
db=$(cx Database); dbuser=$(cx 'User ID'); dbpass=$(cx Password)
ftpport=$(val Address | sed 's/.*://'); ftpuser=$(val User); ftppass=$(val Password)

if ! command -v mono >/dev/null || ! command -v mysqld >/dev/null || [ ! -d /usr/lib/python3/dist-packages/pyftpdlib ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends mono-devel mariadb-server python3-pyftpdlib >/dev/null
fi

if ! mysqladmin ping --silent >/dev/null 2>&1; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    setsid mysqld_safe --sql-mode=MSSQL </dev/null >/dev/null 2>&1 &
    until mysqladmin ping --silent >/dev/null 2>&1; do sleep 1; done
fi
mysql -e "CREATE DATABASE IF NOT EXISTS $db; CREATE USER IF NOT EXISTS '$dbuser'@'%' IDENTIFIED BY '$dbpass';
          CREATE USER IF NOT EXISTS '$dbuser'@'localhost' IDENTIFIED BY '$dbpass';
          GRANT ALL ON $db.* TO '$dbuser'@'%'; GRANT ALL ON $db.* TO '$dbuser'@'localhost';"
mysql "$db" < src/schema.sql

mkdir -p "$FTP_DIR/$(val SplioFTPOptOutDir)"
if ! pgrep -f "pyftpdlib -i 127.0.0.1 -p $ftpport" >/dev/null; then
    setsid /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p "$ftpport" -u "$ftpuser" -P "$ftppass" -d "$FTP_DIR" -w </dev/null >/dev/null 2>&1 &
    until (exec 3<>/dev/tcp/127.0.0.1/"$ftpport") 2>/dev/null; do sleep 1; done
fi
