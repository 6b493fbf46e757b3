#!/bin/bash
# Stand-in for the desktop client's sharing: the real program keeps its owner's packages in the site's
# database. This one creates that database from the schema when it is missing, adds one package with the
# files or folders given and prints the package link.
# Usage: stubs/share.sh [-n NAME] [-p PRIVACY 0-3] [-w PASSWORD] [-u USER:PASSWORD]... [-e EXPIRES yyyy-mm-dd]
#                       [-b BANDWIDTH] [-m MAXDOWNLOADS] [-i (inactive)] FILE_OR_FOLDER...
# OUTPOST_SITE: the site folder (default: ../outPost beside this script); OUTPOST_URL: its address.
set -e
site=${OUTPOST_SITE:-$(dirname "$0")/../outPost}
db=$site/App_Data/outPost.db
[ -f "$db" ] || sqlite3 "$db" < "$site/App_Data/schema.sql"
name=Package privacy=0 password= expires= bandwidth=65536 max=0 inactive=0 users=()
while getopts "n:p:w:u:e:b:m:i" opt; do
  case $opt in
    n) name=$OPTARG ;; p) privacy=$OPTARG ;; w) password=$OPTARG ;; u) users+=("$OPTARG") ;;
    e) expires=$OPTARG ;; b) bandwidth=$OPTARG ;; m) max=$OPTARG ;; i) inactive=1 ;; *) exit 2 ;;
  esac
done
shift $((OPTIND - 1))
# sets a parameter of the sqlite3 shell to a text value
param() { local v=${2//\'/\'\'}; v=${v//\\/\\\\}; echo ".parameter set $1 \"'${v//\"/\\\"}'\""; }
{
  echo ".timeout 10000"
  param @name "$name"; param @privacy "$privacy"; param @password "$password"; param @bandwidth "$bandwidth"
  param @max "$max"; param @inactive "$inactive"; param @expires "$expires"
  echo "INSERT INTO Packages (PackageName, Privacy_, PasswordValue, Bandwidth, IsExpirationDate, ExpirationDate, InActive, MaxDownloads)
        VALUES (@name, @privacy, @password, @bandwidth, @expires <> '', NULLIF(@expires, ''), @inactive, @max);"
  echo "CREATE TEMP TABLE New AS SELECT last_insert_rowid() AS id;"
  for u in "${users[@]}"; do
    param @user "${u%%:*}"; param @pass "${u#*:}"
    echo "INSERT INTO PackageUsers (GroupIdentifier, UserName, Password) SELECT id, @user, @pass FROM New;"
  done
  for f in "$@"; do
    param @path "$(realpath "$f")"
    echo "INSERT INTO Items (GroupIdentifier, ItemFullName) SELECT id, @path FROM New;"
  done
  echo "SELECT id FROM New;"
} | sqlite3 "$db" > "$db.id"
echo "${OUTPOST_URL:-http://127.0.0.1:8080}/Frmlogin.aspx?id=$(cat "$db.id")!$RANDOM"
rm -f "$db.id"
