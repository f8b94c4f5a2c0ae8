#!/bin/bash
# Sample data: lays out anew the installed system at /C/Sistema and, in the
# folder SERVIDOR_FTP names, a newer update in all five folders (BD with the .mdb
# and its HumDBIni.RAR archive), a file that is only on the server, one that is
# not newer and an empty one.
set -e
antigo="2026-01-05 10:00"
novo="2026-06-01 10:00"
rm -rf /C/Sistema "$SERVIDOR_FTP"
mkdir -p /C/Sistema/{Bin,Help,Relats,BD,Docs,Comp,Updater} "$SERVIDOR_FTP"/{Bin,Help,Relats,BD,Docs}
for arquivo in Bin/Sistema.exe Help/Ajuda.chm Relats/Folha.rpt BD/HumDBIni77.mdb Docs/Manual.txt; do
    echo "versao 1 de $arquivo" > "/C/Sistema/$arquivo"
    echo "versao 2 de $arquivo" > "$SERVIDOR_FTP/$arquivo"
done
echo "dll nova" > "$SERVIDOR_FTP/Bin/Novo.dll"
echo "leia-me" | tee /C/Sistema/Docs/Leiame.txt > "$SERVIDOR_FTP/Docs/Leiame.txt"
touch /C/Sistema/Docs/Vazio.txt "$SERVIDOR_FTP/Docs/Vazio.txt"
cp "$(dirname "$0")/Rar.exe" /C/Sistema/Updater/Rar.exe
(cd "$SERVIDOR_FTP" && bsdtar -a -cf BD/HumDBIni.RAR --format zip BD/HumDBIni77.mdb)
find /C/Sistema -type f -exec touch -d "$antigo" {} +
find "$SERVIDOR_FTP" -type f -exec touch -d "$novo" {} +
touch -d "$antigo" "$SERVIDOR_FTP/Docs/Leiame.txt"
