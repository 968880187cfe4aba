#!/usr/bin/env bash
# Seeds the state of the stand-in hosts for FWConf and its tests; source it, since it exports the
# settings that point the program at that state. The folder FWCONF_STATE (default:
# $TMPDIR/fwconf; keep it lower-case, as the code lower-cases program paths) holds Mono's registry
# (MONO_REGISTRY_PATH) and the firewall stand-in's file (NETFW_STANDIN_FILE). The registry gets the
# SQL service of the instance whose catalog is marked maincat=1 in 002's conf.txt ("MSSQL$" + the
# instance), with an imagepath to a placeholder sqlservr.exe made here; with --no-service that
# service is taken out instead. The firewall's rules are kept from one run to the next.
state=${FWCONF_STATE:-${TMPDIR:-/tmp}/fwconf}
export MONO_REGISTRY_PATH=$state/registry NETFW_STANDIN_FILE=$state/firewall.dat
conf=$(dirname "${BASH_SOURCE[0]}")/../002_BELVONOFrameworkCore/src/conf.txt
instance=$(tr -d '\r' < "$conf" | awk -F'\t' '/^\t[^\t]/ { inst = $2 } /^\t+maincat=1$/ { print inst; exit }')
key=$MONO_REGISTRY_PATH/LocalMachine/system/currentcontrolset/services/mssql\$${instance,,}
sqlservr=$state/mssql/binn/sqlservr.exe
rm -rf "$key"
mkdir -p "$state"
if [ "${1:-}" != --no-service ]; then
  mkdir -p "$key" "$(dirname "$sqlservr")"
  : > "$sqlservr"
  printf '<values>\n<value name="imagepath" type="string">%s</value>\n</values>\n' "$sqlservr" > "$key/values.xml"
fi
