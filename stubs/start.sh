#!/usr/bin/env bash
# Starts one program by its part number (e.g. `bash stubs/start.sh 001`), with the stand-ins it needs,
# under Xvfb when no display is set, with MONO_IOMAP=all.
set -euo pipefail
cd "$(dirname "$0")/.."
ROOT=$PWD
export MONO_IOMAP=all
PIDS=""
trap 'kill $PIDS 2>/dev/null || true' EXIT
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :97 -noreset -screen 0 1280x1024x24 >/dev/null 2>&1 & PIDS=$!
  export DISPLAY=:97
  for _ in $(seq 100); do [ -e /tmp/.X11-unix/X97 ] && break; sleep 0.1; done
fi
case "${1:-}" in
  001) PROJ=001_part/src/part.vbproj; EXE=001_part/src/bin/Debug/net48/数据迁移工具.exe
       NEED="sql"; SQLPORT=1433; SQLDATA=001_part/src/bin/Debug/net48/data; SETUP=setup001 ;;
  002) PROJ=002_AccessUplaodPririVio/src/AccessUplaodPririVio.vbproj; EXE=002_AccessUplaodPririVio/src/bin/Debug/net48/AccessUplaod_PririVio.exe
       NEED="sql web"; SETUP=setup002 ;;
  003) PROJ=003_AccessUploadCyreren/src/AccessUploadCyreren.vbproj; EXE=003_AccessUploadCyreren/src/bin/Debug/net48/AccessUpload_Cyreren.exe
       NEED="sql web"; SETUP=setup003 ;;
  004) PROJ=004_AccessUploadLANRENEX/src/AccessUploadLANRENEX.vbproj; EXE=004_AccessUploadLANRENEX/src/bin/Debug/net48/AccessUpload_LANRENEX.exe
       NEED="sql web"; SETUP=setup004 ;;
  005) PROJ=005_AccessUploaddalsarex/src/AccessUploaddalsarex.vbproj; EXE=005_AccessUploaddalsarex/src/bin/Debug/net48/AccessUpload_dalsarex.exe
       NEED="web"; SETUP=setup005 ;;
  006) PROJ=006_QuabeRix/example/Example.vbproj; EXE=006_QuabeRix/example/bin/Debug/net48/Example.exe
       NEED="device"; DEVPORT=9000 ;;
  007) PROJ=007_CardIdentification/src/CardIdentification.vbproj; EXE=007_CardIdentification/src/bin/Debug/net48/CardIdentification.exe
       NEED="sql"; SETUP=setup007; FAMILY=${2:-FC989M} ;;
  008) PROJ=008_AccessUploadVALROLIO/src/AccessUploadVALROLIO.csproj; EXE=008_AccessUploadVALROLIO/src/bin/Debug/net48/AccessUpload_VALROLIO.exe
       NEED="sql"; SETUP=setup008 ;;
  009) PROJ=009_ICEdit/src/ICEdit.vbproj; EXE=009_ICEdit/src/bin/Debug/net48/ICEdit.exe
       NEED="sql"; SETUP=setup009; READER=${2:-FC502M} ;;
  *) echo "usage: bash stubs/start.sh 001"; exit 2 ;;
esac
dotnet build "$PROJ"
# Stand-ins the part NEEDs, each on a free port, stopped with the Xvfb above when the program ends; its SETUP points
# its settings at them.
free_port() { local p; for p in $(shuf -i 20000-60000 -n 50); do (exec 3<>/dev/tcp/127.0.0.1/$p) 2>/dev/null || { echo $p; return; }; done; }
wait_port() { for _ in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null && return; sleep 0.1; done; }
for s in ${NEED:-}; do
  case $s in
    sql) dotnet build stubs/SqlServer/SqlServer.vbproj; SQLPORT=${SQLPORT:-$(free_port)}
         mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe --port $SQLPORT ${SQLDATA:+--data "$SQLDATA"} & PIDS="$PIDS $!"; wait_port $SQLPORT ;;
    device) dotnet build stubs/Device/Device.vbproj
         mono stubs/Device/bin/Debug/net48/Device.exe --family FC8900 --sn FC-8900A00000001 --tcp $DEVPORT & PIDS="$PIDS $!"; wait_port $DEVPORT ;;
    web) dotnet build stubs/WebService/WebService.vbproj; WEBPORT=$(free_port)
         mono stubs/WebService/bin/Debug/net48/WebService.exe --port $WEBPORT & PIDS="$PIDS $!"; wait_port $WEBPORT ;;
  esac
done
# 001: a sample Access database beside the program (Sample.mdb, made anew each start) to convert into the card
# database of its own data folder (SQLDATA), which other parts' starts do not change.
setup001() { bash "$ROOT/stubs/OleDb/sample.sh" Sample.mdb; }
# 004: Setting.xml beside the program: the card database (DBDetial, Base64 of its JSON) and the web address.
setup004() {
  local db; db=$(printf '{"CheckType":2,"ServerIP":"127.0.0.1,%s","DBName":"Card3500","User":"Admin","Password":"123"}' $SQLPORT | base64 -w0)
  printf '<?xml version="1.0" encoding="utf-8"?>\n<Setting><Values><DBDetial>%s</DBDetial><WebURL>http://127.0.0.1:%s/004/</WebURL></Values></Setting>\n' "$db" $WEBPORT > Setting.xml
}
# 002, 003: Setting.xml as 004's with their own web address, and the photos their uploads read (the stand-in's sample).
setup002() { setup004; sed -i "s#/004/#/002/#" Setting.xml; cp "$ROOT/stubs/WebService/Photo.jpg" Record.jpg
  mkdir -p Image; for i in 1 2 3; do cp "$ROOT/stubs/WebService/Photo.jpg" Image/$i.jpg; done; }
setup003() { setup004; sed -i "s#/004/#/003/#" Setting.xml; cp "$ROOT/stubs/WebService/Photo.jpg" 095154_214.jpg; }
# 005: the web address in the program's .config.
setup005() { sed -i "s#key=\"URL\" value=\"[^\"]*\"#key=\"URL\" value=\"http://127.0.0.1:$WEBPORT/005/\"#" AccessUpload_dalsarex.exe.config; }
# 008: Setting.xml as 004's without a web address, and 008's sample rows put once into the card database.
setup008() { WEBPORT=0 setup004; sed -i "s#<WebURL>[^<]*</WebURL>##" Setting.xml
  csharp -r:System.Data -e "var c = new System.Data.SqlClient.SqlConnection(\"server=127.0.0.1,$SQLPORT;database=Card3500;uid=Admin;password=123\"); c.Open();
    if ((int)new System.Data.SqlClient.SqlCommand(\"select count(*) from PersonnelExtend where IDCode is not null\", c).ExecuteScalar() == 0)
      new System.Data.SqlClient.SqlCommand(System.IO.File.ReadAllText(\"$ROOT/008_AccessUploadVALROLIO/Sample.sql\"), c).ExecuteNonQuery();"; }
# 007: System.XML beside the program (the card database), and a controller (bash stubs/start.sh 007 [FC989M|Water|POS])
# on a serial line: a socat pty pair whose COM3 link sits beside the program, opened through libserialpty.so.
setup007() {
  printf '<?xml version="1.0" encoding="utf-8"?>\n<Values><Main><DBMode>SQLServer</DBMode><DBAddr>127.0.0.1,%s</DBAddr><DatabaseName>Card3500</DatabaseName><LogMode>2</LogMode><DBName>Admin</DBName><DBPW>123</DBPW></Main></Values>\n' $SQLPORT > System.XML
  dotnet build "$ROOT/stubs/Device/Device.vbproj" >/dev/null
  eval "$(bash "$ROOT/stubs/SerialPty/pair.sh" . COM3)"; PIDS="$PIDS $SOCAT_PID"
  mono "$ROOT/stubs/Device/bin/Debug/net48/Device.exe" --family $FAMILY --sn "$(printf '%-15s1' $FAMILY | tr ' ' 0)" --serial "$PEER" & PIDS="$PIDS $!"
  export LD_PRELOAD=$PRELOAD
}
# 009: System.XML as 007's, and a card reader (bash stubs/start.sh 009 [FC502M|FC502MS]) with a blank card on it: an
# FC532M-family reader on a serial line (COM3, as 007's controller), or the FC502MS stand-in stubs/CVAPIV01, whose
# card is the file COM9 beside the program (kept from start to start).
setup009() {
  printf '<?xml version="1.0" encoding="utf-8"?>\n<Values><Main><DBMode>SQLServer</DBMode><DBAddr>127.0.0.1,%s</DBAddr><DatabaseName>Card3500</DatabaseName><LogMode>2</LogMode><DBName>Admin</DBName><DBPW>123</DBPW></Main></Values>\n' $SQLPORT > System.XML
  if [ "$READER" = FC502MS ]; then [ -f COM9 ] || printf CVAPIV01 > COM9; return; fi
  dotnet build "$ROOT/stubs/Device/Device.vbproj" >/dev/null
  eval "$(bash "$ROOT/stubs/SerialPty/pair.sh" . COM3)"; PIDS="$PIDS $SOCAT_PID"
  mono "$ROOT/stubs/Device/bin/Debug/net48/Device.exe" --family FC532M --serial "$PEER" & PIDS="$PIDS $!"
  export LD_PRELOAD=$PRELOAD
}
cd "$(dirname "$EXE")"
${SETUP:-true}
mono "$(basename "$EXE")"
