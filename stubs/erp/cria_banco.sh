#!/bin/bash
# Creates the ERP database stand-in (schema.sql, and the sample rows of dados.sql) on the local
# Firebird server, logged in as SYSDBA/masterkey. An existing database file is left as it is.
# Usage: stubs/erp/cria_banco.sh [database file]
set -e
dir=$(cd "$(dirname "$0")" && pwd)
banco=${1:-/var/lib/firebird/3.0/data/integracao_mobile.fdb}
[ -e "$banco" ] && exit 0
{ echo "CREATE DATABASE 'localhost:$banco' USER 'SYSDBA' PASSWORD 'masterkey';"
  cat "$dir/schema.sql" "$dir/dados.sql"; } | isql-fb -q -bail
