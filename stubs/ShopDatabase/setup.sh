#!/usr/bin/env bash
# Shop database / ODBC stand-in: starts this machine's PostgreSQL, creates SytaTo's sample
# database and one database per shop backend with the users and passwords the backends' GetDatabaseConnectionSettings
# give, writes their system DSNs to /etc/odbc.ini (unixODBC) and their names to Mono's registry (HKLM ODBC Data
# Sources, where ConnectionForm and Utilities.GetODBCs list them), builds the kernel32 INI stand-in and maps it and
# odbccp32 in Mono's global config, and starts the SQL Server host stand-in (SqlServerProxy, on 127.0.0.1:14330) that
# the SQL Server backends' DSNs point at. Idempotent; run as root.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"

# --- kernel32 INI stand-in, and the dllmaps in Mono's machine-wide config ---
command -v cc >/dev/null || apt-get install -y -qq gcc libc6-dev >/dev/null
mkdir -p "$here/lib"
[ "$here/lib/libkernel32.so" -nt "$here/kernel32.c" ] || cc -shared -fPIC -O2 -o "$here/lib/libkernel32.so" "$here/kernel32.c"
lib="$here/lib/libkernel32.so"
conf=/etc/mono/config
sed -i '/<!-- ShopDatabase stand-in/,/<!-- \/ShopDatabase stand-in -->/d' "$conf"
block="	<!-- ShopDatabase stand-in: written by $here/setup.sh -->"
for dll in kernel32 kernel32.dll; do
  block+="
	<dllmap dll=\"i:$dll\" os=\"!windows\">
		<dllentry dll=\"$lib\" name=\"GetPrivateProfileStringW\" target=\"GetPrivateProfileStringW\"/>
		<dllentry dll=\"$lib\" name=\"WritePrivateProfileStringW\" target=\"WritePrivateProfileStringW\"/>
	</dllmap>"
done
# Mono hands a Declare's ByVal strings over as UTF-8 whatever its Unicode keyword says, so SQLConfigDataSourceW goes
# to unixODBC's 8-bit SQLConfigDataSource, which takes the same arguments.
for dll in odbccp32 odbccp32.dll; do
  block+="
	<dllmap dll=\"i:$dll\" os=\"!windows\">
		<dllentry dll=\"libodbcinst.so.2\" name=\"SQLConfigDataSourceW\" target=\"SQLConfigDataSource\"/>
	</dllmap>"
done
block+="
	<!-- /ShopDatabase stand-in -->"
BLOCK="$block" awk '/<\/configuration>/ { print ENVIRON["BLOCK"] } { print }' "$conf" > "$conf.new" && mv "$conf.new" "$conf"

# --- PostgreSQL ---
read -r ver cluster < <(pg_lsclusters -h | awk 'NR == 1 { print $1, $2 }')
hba=/etc/postgresql/$ver/$cluster/pg_hba.conf
# "sa" is the login of four SQL Server families, each with its own password; on their databases it needs none.
before=$(md5sum < "$hba")
sed -i '/ShopDatabase stand-in/d' "$hba"
sed -i '0,/^host/s//host    cymerio,mkey,maxxtraxx,rowritersql    sa    127.0.0.1\/32    trust    # ShopDatabase stand-in\nhost/' "$hba"
# SqlServerProxy reads each database's table and column names as "shopproxy", which needs no password from here.
sed -i '0,/^host/s//host    all    shopproxy    127.0.0.1\/32    trust    # ShopDatabase stand-in\nhost/' "$hba"
[ "$before" = "$(md5sum < "$hba")" ] || changed=1
if pg_lsclusters -h | awk -v c="$cluster" '$2 == c { exit $4 == "online" ? 0 : 1 }'; then
  [ -z "${changed:-}" ] || pg_ctlcluster "$ver" "$cluster" reload
else
  pg_ctlcluster "$ver" "$cluster" start
fi
psql_as() { PGOPTIONS="-c client_min_messages=warning" runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 "$@"; }

# dsn|database|owner|owner's password|other login:password ...|"dsn" where the code gives no login, so the DSN holds it
families='SytaToSample|sytato_sample|sytato|sytato|
BOT_CYMERIO|cymerio|sa||
BOT_MKEY|mkey|sa||
BOT_MAXXTRAXX|maxxtraxx|sa||MaxxTraxx:<MAXXTRAXX_PASSWORD>
MITCHELL59|mitchell59|DATABASE_USER|DATABASE_PASSWORD|
BOT_M1SK|mitchellse|SMUser|<database-password>|
BOT_ROW|rowriter|rowriter|rowriter||dsn
BOT_ROWSQL|rowritersql|sa||ROW_Support:<SUPPORT_DB_PASSWORD>
BOT_SELRATIX|selratix|selratix|selratix||dsn
BOT_SOLDEMEX|soldemex|TRACS|ccfhmm|
tiremaster|tiremaster|company|<DB_PASSWORD_1>|ralrovex:<DB_PASSWORD_3>
BOT_VAST|vast|VastOffice|<database-password>|'
role_sql() {  # login password
  local pw=""; [ -n "$2" ] && pw=" PASSWORD '$2'"
  echo "DO \$\$ BEGIN IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = '$1') THEN CREATE ROLE \"$1\" LOGIN; END IF; END \$\$;"
  echo "ALTER ROLE \"$1\" LOGIN$pw;"
}
sql="$(role_sql shopproxy "")"$'\n'
while IFS='|' read -r dsn db owner pw others dsnlogin; do
  sql+="$(role_sql "$owner" "$pw")"$'\n'
  for o in $others; do sql+="$(role_sql "${o%%:*}" "${o#*:}")"$'\n'; done
  sql+="SELECT 'CREATE DATABASE $db OWNER \"$owner\"' WHERE NOT EXISTS (SELECT FROM pg_database WHERE datname = '$db')"$'\n\\gexec\n'"ALTER DATABASE $db OWNER TO \"$owner\";"$'\n'
done <<< "$families"
psql_as <<< "$sql"
while IFS='|' read -r dsn db owner pw others dsnlogin; do
  for o in $others; do psql_as -d "$db" -c "GRANT ALL ON DATABASE $db TO \"${o%%:*}\"; GRANT ALL ON SCHEMA public TO \"${o%%:*}\";"; done
done <<< "$families"
# MitchellSE's tables live in schema SM.
psql_as -d mitchellse -c 'CREATE SCHEMA IF NOT EXISTS sm AUTHORIZATION "SMUser";'
# SytaTo's sample data.
psql_as -d sytato_sample <<'SQL'
SET ROLE sytato;
CREATE TABLE IF NOT EXISTS customers (id integer PRIMARY KEY, name varchar(50), phone varchar(20));
CREATE TABLE IF NOT EXISTS orders (id integer PRIMARY KEY, customer_id integer REFERENCES customers, total numeric(10,2), ordered date);
INSERT INTO customers VALUES (1, 'Ada Brake', '5551230001'), (2, 'Bo Clutch', '5551230002') ON CONFLICT DO NOTHING;
INSERT INTO orders VALUES (1, 1, 120.50, '2024-03-01'), (2, 2, 80.00, '2024-03-02'), (3, 1, 42.25, '2024-03-05') ON CONFLICT DO NOTHING;
SQL

# --- SQL Server host stand-in: rewrites the SQL Server backends' SQL for PostgreSQL (see SqlServerProxy/Program.vb) ---
proxy_port=14330
sqlserver=" BOT_CYMERIO BOT_MKEY BOT_MAXXTRAXX BOT_M1SK BOT_ROWSQL BOT_SELRATIX tiremaster BOT_VAST "
proxy="$here/SqlServerProxy/bin/Debug/net48/SqlServerProxy.exe"
[ -f "$proxy" ] || dotnet build -v q -nologo "$here/SqlServerProxy/SqlServerProxy.vbproj" >/dev/null
if ! (exec 3<>/dev/tcp/127.0.0.1/$proxy_port) 2>/dev/null; then
  setsid nohup mono "$proxy" "$proxy_port" 5432 >>/tmp/SqlServerProxy.log 2>&1 < /dev/null &
  for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$proxy_port) 2>/dev/null && break; sleep 0.1; done
fi

# T-SQL's IIF, DATEADD, DATEDIFF (the proxy sends the date part as a string; a number as a date counts days from
# 1900-01-01) and + between strings, in each database behind the proxy.
while IFS='|' read -r dsn db _; do
  if [[ "$sqlserver" == *" $dsn "* ]]; then psql_as -d "$db" <<'SQL'
CREATE OR REPLACE FUNCTION iif(boolean, anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $1 THEN $2 ELSE $3 END';
CREATE OR REPLACE FUNCTION tsql_datetime(d anycompatible) RETURNS timestamp LANGUAGE plpgsql STABLE AS $$BEGIN IF pg_typeof(d) = 'integer'::regtype THEN RETURN DATE '1900-01-01' + d; END IF; RETURN d; END$$;
CREATE OR REPLACE FUNCTION dateadd(unit text, n integer, d anycompatible) RETURNS timestamp LANGUAGE sql STABLE AS $$SELECT tsql_datetime(d) + n * ('1 ' || unit)::interval$$;
-- a and b in two type families, so that a may be the number 0 where b is a date
CREATE OR REPLACE FUNCTION datediff(unit text, a anyelement, b anycompatible) RETURNS integer LANGUAGE sql STABLE AS $$SELECT ((extract(epoch FROM date_trunc(unit, tsql_datetime(b))) - extract(epoch FROM date_trunc(unit, tsql_datetime(a)))) / extract(epoch FROM ('1 ' || unit)::interval))::integer$$;
DROP OPERATOR IF EXISTS + (text, text);
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
SQL
  fi
done <<< "$families"

# --- DSNs: /etc/odbc.ini for unixODBC, value names in Mono's HKLM for the DSN lists ---
touch /etc/odbc.ini    # odbcinst writes only into an existing file
regdir="/etc/mono/registry/LocalMachine/software/odbc/odbc.ini/odbc data sources"
mkdir -p "$regdir"
values="<values>"
while IFS='|' read -r dsn db owner pw others dsnlogin; do
  extra=""
  [ "$dsnlogin" = dsn ] && extra=$'\nUsername='"$owner"$'\nPassword='"$pw"
  port=5432
  # Through the proxy: plain text, and parameters sent inside the SQL text, so batches and IF blocks can be rewritten.
  [[ "$sqlserver" == *" $dsn "* ]] && port=$proxy_port && extra+=$'\nSSLmode=disable\nUseServerSidePrepare=0'
  printf '[%s]\nDescription=ShopDatabase stand-in\nDriver=PostgreSQL Unicode\nServername=127.0.0.1\nPort=%s\nDatabase=%s%s\n' \
    "$dsn" "$port" "$db" "$extra" | odbcinst -i -s -l -r >/dev/null
  values+="<value name=\"$dsn\" type=\"string\">PostgreSQL Unicode</value>"
done <<< "$families"
echo "$values</values>" > "$regdir/values.xml"
