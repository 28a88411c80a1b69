#!/usr/bin/env bash
# Makes 009_ICEdit/src/SoftData.bin (also read by 007): the IC card key table FrmEdit/FrmMain read through
# DES_y.GetDecryptFile(file, ""), i.e. this XML encrypted by DataTool's DES_y under the empty password's file key.
# Each PasswordNN is "key|in use|purpose" (purposes 7-12 are required, 16 is 007's system check sector).
# Needs DataTool built (dotnet build DataTool/DataTool.vbproj) and mono's csharp.
set -euo pipefail
cd "$(dirname "$0")/.."
X='<?xml version="1.0" encoding="utf-8"?><Values><CardPassword>'
for i in $(seq 0 15); do
  case $i in 1) u=1; t=1 ;; 4) u=1; t=16 ;; 7|8|9|10|11|12) u=1; t=$i ;; *) u=0; t=0 ;; esac
  X+=$(printf '<Password%02d>131F%02d53FC11|%d|%d</Password%02d>' $i $i $u $t $i)
done
X+='</CardPassword></Values>'
csharp -r:DataTool/bin/Debug/net48/DataTool.dll -e "var d = new DataTool.DES_y(); var b = System.Text.Encoding.UTF8.GetBytes(\"${X//\"/\\\"}\"); d.InitializeKey(System.Text.Encoding.ASCII.GetBytes(\"DataTool\"), 0); d.EncryptAnyLength(b, b.Length, 0); System.IO.File.WriteAllBytes(\"009_ICEdit/src/SoftData.bin\", d.GetCiphertextAnyLength());"
