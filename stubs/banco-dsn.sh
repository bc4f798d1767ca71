#!/usr/bin/env bash
# Stand-in for the database behind the DSN that class 4, method 0 opens through ADO (see README.md):
# installs and starts PostgreSQL with psqlODBC, creates the role b1usuario, the database b1banco
# holding a schema of the role's name with a one-row DUMMY table, the DSN B1DSN, and registers the
# ODBC driver name B1CRHPROXY32 in Mono's registry (HKLM), as that driver's installer would.
set -euo pipefail
export PGOPTIONS="-c client_min_messages=warning"
export DEBIAN_FRONTEND=noninteractive
if ! dpkg -s postgresql odbc-postgresql unixodbc >/dev/null 2>&1; then
  apt-get update -qq
  apt-get install -y -qq --no-install-recommends postgresql odbc-postgresql unixodbc >/dev/null
fi

versao=$(ls /etc/postgresql | sort -n | tail -n 1)
pg_ctlcluster "$versao" main status >/dev/null || pg_ctlcluster "$versao" main start

como_postgres() { su postgres -c "psql -v ON_ERROR_STOP=1 -qtA $*"; }
if [ -z "$(como_postgres "-c \"SELECT 1 FROM pg_roles WHERE rolname = 'b1usuario'\"")" ]; then
  echo "CREATE ROLE b1usuario LOGIN PASSWORD :'senha';" | como_postgres -v senha=b1senha
fi
if [ -z "$(como_postgres "-c \"SELECT 1 FROM pg_database WHERE datname = 'b1banco'\"")" ]; then
  su postgres -c "createdb -O b1usuario b1banco"
fi
PGPASSWORD=b1senha psql -h localhost -U b1usuario -d b1banco -v ON_ERROR_STOP=1 -q <<'SQL'
CREATE SCHEMA IF NOT EXISTS b1usuario;
CREATE TABLE IF NOT EXISTS b1usuario.dummy (dummy char(1));
INSERT INTO b1usuario.dummy SELECT NULL WHERE NOT EXISTS (SELECT 1 FROM b1usuario.dummy);
SQL

if ! grep -q '^\[B1DSN\]' /etc/odbc.ini 2>/dev/null; then
  cat >> /etc/odbc.ini <<'INI'
[B1DSN]
Description=Banco de substituição do DSN (PostgreSQL)
Driver=PostgreSQL Unicode
Servername=localhost
Port=5432
Database=b1banco
INI
fi

chave="/etc/mono/registry/LocalMachine/software/odbc/odbcinst.ini/odbc drivers"
mkdir -p "$chave"
[ -f "$chave/values.xml" ] || printf '<values>\n</values>\n' > "$chave/values.xml"
grep -q 'name="B1CRHPROXY32"' "$chave/values.xml" ||
  sed -i 's#</values>#<value name="B1CRHPROXY32" type="string">Installed</value>\n</values>#' "$chave/values.xml"
