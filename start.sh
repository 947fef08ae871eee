#!/usr/bin/env bash
# Builds the installer and starts it under Mono with the stand-ins it needs here (README): the
# download server serving FOLDER on 127.0.0.1:PORT, reached through http_proxy, and drive C:'s
# backup folder in the program's working folder.   Usage: bash start.sh FOLDER [PORT]
set -eu
folder=$(realpath "$1")
port=${2:-8080}
cd "$(dirname "$0")"
dotnet build stubs/DownloadServer -nologo -v q
dotnet build src -nologo -v q
mono stubs/DownloadServer/bin/Debug/net48/DownloadServer.exe "$folder" "$port" &
trap "kill $!" EXIT
sleep 1
cd src/bin/Debug/net48
mkdir -p C:/Minecraft_Backup
[ -L 'C:\Minecraft_Backup' ] || ln -s C:/Minecraft_Backup 'C:\Minecraft_Backup'
MONO_IOMAP=all http_proxy=http://127.0.0.1:$port mono OptiFineHDBModInstaller.exe
