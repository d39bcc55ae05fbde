#!/usr/bin/env bash
# Stand-in for a Windows machine's disk: lays out, in the folder given, the programs and files that the
# agent's jobs look for, and prints the environment and working directory to start the agent with
# (eval-able lines: export ...; cd ...).
#
#   stubs/programs/lay-out-machine.sh <folder> [user]        (user: the profile that holds winget; alice)
#
# <folder> plays the system drive C:\ and the agent starts in <folder>/Windows/System32, because on Linux
# Environment.GetFolderPath(System) is "" and the code's System32-relative paths become relative to the
# working directory:
#   Windows/System32/esentutl.exe                  AppHistoryScanner: Path.Combine(System, "esentutl.exe")
#   Windows/System32/C:\Windows\System32\sru\SRUDB.dat
#                                                  AppHistoryScanner's SRUM_DB_PATH, one file of that name;
#                                                  the ESE stand-in's JSON (format below), 2 apps, 2 users
#   Windows/System32/C:\/...                       DiskAnalyzer's drive root "C:\" (a folder of that name);
#                                                  also volume C (disk 0, SSD) for DriveOptimiser
#   Windows/System32/D:\/...                       volume D (disk 1, HDD), a few files
#   Windows/System32/volumes.csv                   the volumes C and D, which the Storage module and
#                                                  defrag.exe read (format in the Storage module)
#   Windows/System32/{ping,tracert,nslookup,powershell,defrag}.exe
#                                                  found on PATH, as System32 is on Windows
#   Windows/System32/WindowsPowerShell/v1.0/Modules/Defender   Get-MpComputerStatus; on PSModulePath
#   Windows/System32/WindowsPowerShell/v1.0/Modules/Storage    Get-Volume, Get-Partition, Get-PhysicalDisk,
#                                                  Optimize-Volume; on PSModulePath
#   Users/<user>/AppData/Local/Microsoft/WindowsApps/winget.exe (+ winget-upgrades.json, 3 packages)
#                                                  WindowsUpdateScanner: System\..\..\Users\*\AppData\...
#   ProgramData/Microsoft/Windows Defender/Platform/4.18.24090.11-0/MpCmdRun.exe
#   ProgramData/Microsoft/Windows Defender/defender-state.json    ProgramData is exported (DefenderManager
#                                                  reads %ProgramData%); first signatures installed
#   Program Files/OpcBridge/OpcBridge.exe (+ opc-values.json: Sim.OpcServer.1 with 3 tags)  on PATH
# Needs python3, and pwsh (dotnet tool install --global PowerShell --version 7.6.10) for powershell.exe;
# ping.exe and tracert.exe need iputils-ping and traceroute.
#
# SRUM database JSON, as the ESE stand-in and esentutl.exe read it:
#   {"state": "Clean Shutdown" | "Dirty Shutdown",
#    "tables": {"<table>": {"columns": {"<column>": "<JET_coltyp name>", ...},
#                           "rows": [{"<column>": <value>, ...}, ...]}}}
#   values: Bit true/false; UnsignedByte, Short, Long, Currency integers; IEEESingle, IEEEDouble numbers;
#   DateTime an ISO 8601 UTC string; Binary, LongBinary base64; Text, LongText strings; null or absent = NULL.

set -euo pipefail
if [ $# -lt 1 ]; then echo "usage: $0 <folder> [user]" >&2; exit 2; fi
stubs=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$1"
root=$(cd "$1" && pwd)
user=${2:-alice}

sys32="$root/Windows/System32"
apps="$root/Users/$user/AppData/Local/Microsoft/WindowsApps"
platform="$root/ProgramData/Microsoft/Windows Defender/Platform/4.18.24090.11-0"
bridge="$root/Program Files/OpcBridge"
modules="$sys32/WindowsPowerShell/v1.0/Modules"
mkdir -p "$sys32" "$apps" "$platform" "$bridge" "$modules" "$root/Users/$user/Documents" "$root/Users/bob/Documents"

install -m 755 "$stubs"/{esentutl,ping,tracert,nslookup,powershell,defrag}.exe "$sys32/"
install -m 755 "$stubs/winget.exe" "$apps/"
install -m 755 "$stubs/MpCmdRun.exe" "$platform/"
install -m 755 "$stubs/OpcBridge.exe" "$bridge/"
rm -rf "$modules/Defender" "$modules/Storage"
cp -r "$stubs/Modules/Defender" "$stubs/Modules/Storage" "$modules/"

# Files on the "drive" that DiskAnalyzer scans, and a few in the user profiles for Defender's scans.
drive="$sys32/C:\\"
mkdir -p "$drive/Users/$user/Documents" "$drive/Users/$user/Downloads" "$drive/Windows/Temp" "$drive/Program Files/Tool"
head -c 300000 /dev/zero > "$drive/Users/$user/Downloads/setup.msi"
head -c 120000 /dev/zero > "$drive/Users/$user/Documents/report.docx"
printf 'notes\n' > "$drive/Users/$user/Documents/notes.txt"
head -c 800000 /dev/zero > "$drive/Windows/Temp/cache.bin"
head -c 50000 /dev/zero > "$drive/Program Files/Tool/tool.exe"
printf 'quarterly figures\n' > "$root/Users/$user/Documents/figures.csv"
printf 'to do\n' > "$root/Users/bob/Documents/todo.txt"

# A second drive, D: on a hard disk, and the volume table (C: is the drive above, on an SSD).
data="$sys32/D:\\"
mkdir -p "$data/Backups" "$data/Media"
head -c 600000 /dev/zero > "$data/Backups/2026-11.zip"
head -c 650000 /dev/zero > "$data/Backups/2026-12.zip"
head -c 400000 /dev/zero > "$data/Media/intro.mp4"
printf 'backups of the office share\n' > "$data/readme.txt"
cat > "$sys32/volumes.csv" <<'EOF'
DriveLetter,DriveType,DiskNumber,MediaType,Size,Folder
C,Fixed,0,SSD,137438953472,C:\
D,Fixed,1,HDD,1099511627776,D:\
EOF

cat > "$apps/winget-upgrades.json" <<'EOF'
[
  {"Name": "Git", "Id": "Git.Git", "Version": "2.40.0", "Available": "2.47.1", "Source": "winget"},
  {"Name": "Mozilla Firefox (x64 en-US)", "Id": "Mozilla.Firefox", "Version": "130.0", "Available": "133.0.3", "Source": "winget"},
  {"Name": "7-Zip 23.01 (x64)", "Id": "7zip.7zip", "Version": "Unknown", "Available": "24.09", "Source": "winget"}
]
EOF

cat > "$bridge/opc-values.json" <<'EOF'
{"Sim.OpcServer.1": {"Line1.Temperature": 21.5, "Line1.Running": true, "Line1.Count": 1042}}
EOF

# Defender's first signature update, as on a new install; it creates defender-state.json.
rm -f "$root/ProgramData/Microsoft/Windows Defender/defender-state.json"
"$platform/MpCmdRun.exe" -SignatureUpdate > /dev/null

# The SRUM database: the id map, app resource usage, network usage and notifications.
python3 - "$sys32/C:\\Windows\\System32\\sru\\SRUDB.dat" <<'PY'
import base64, json, struct, sys

def app(name):
    return base64.b64encode((name + "\0").encode("utf-16-le")).decode()

def sid(text):
    parts = text.split("-")
    rev, auth, subs = int(parts[1]), int(parts[2]), [int(p) for p in parts[3:]]
    raw = bytes([rev, len(subs)]) + auth.to_bytes(6, "big") + b"".join(struct.pack("<I", s) for s in subs)
    return base64.b64encode(raw).decode()

NOTEPAD, CALC, ALICE, BOB = 1, 2, 10, 11
idmap = [
    {"IdType": 0, "IdIndex": NOTEPAD, "IdBlob": app("\\Device\\HarddiskVolume3\\Windows\\System32\\notepad.exe")},
    {"IdType": 0, "IdIndex": CALC, "IdBlob": app("Microsoft.WindowsCalculator_8wekyb3d8bbwe!App")},
    {"IdType": 3, "IdIndex": ALICE, "IdBlob": sid("S-1-5-21-3623811015-3361044348-30300820-1001")},
    {"IdType": 3, "IdIndex": BOB, "IdBlob": sid("S-1-5-21-3623811015-3361044348-30300820-1002")},
]
usage = [  # AppId, UserId, TimeStamp, ForegroundCycleTime, BackgroundCycleTime
    (NOTEPAD, ALICE, "2026-12-01T09:00:00Z", 6_000_000_000, 3_000_000_000),
    (NOTEPAD, ALICE, "2026-12-01T10:00:00Z", 3_000_000_000, 0),
    (CALC, ALICE, "2026-12-02T09:00:00Z", 1_200_000_000, 300_000_000),
    (NOTEPAD, BOB, "2026-12-02T11:00:00Z", 9_000_000_000, 0),
]
network = [  # AppId, UserId, TimeStamp, BytesSent, BytesRecvd
    (NOTEPAD, ALICE, "2026-12-01T10:00:00Z", 1000, 5000),
    (CALC, ALICE, "2026-12-02T09:00:00Z", 2048, 8192),
    (NOTEPAD, BOB, "2026-12-02T11:00:00Z", 100, 200),
]
notes = [(CALC, ALICE, "2026-12-02T09:05:00Z"), (CALC, ALICE, "2026-12-02T09:10:00Z")]

db = {"state": "Clean Shutdown", "tables": {
    "SruDbIdMapTable": {
        "columns": {"IdType": "UnsignedByte", "IdIndex": "Long", "IdBlob": "LongBinary"},
        "rows": idmap},
    "{D10CA2FE-6FCF-4F6D-848E-B2E99266FA89}": {
        "columns": {"AutoIncId": "Long", "TimeStamp": "DateTime", "AppId": "Long", "UserId": "Long",
                    "ForegroundCycleTime": "Currency", "BackgroundCycleTime": "Currency", "FaceTime": "Currency"},
        "rows": [{"AutoIncId": i + 1, "TimeStamp": ts, "AppId": a, "UserId": u, "ForegroundCycleTime": fg,
                  "BackgroundCycleTime": bg, "FaceTime": 0} for i, (a, u, ts, fg, bg) in enumerate(usage)]},
    "{973F5D5C-1D90-4944-BE8E-24B94231A174}": {
        "columns": {"AutoIncId": "Long", "TimeStamp": "DateTime", "AppId": "Long", "UserId": "Long",
                    "InterfaceLuid": "Currency", "L2ProfileId": "Long", "BytesSent": "Currency", "BytesRecvd": "Currency"},
        "rows": [{"AutoIncId": i + 1, "TimeStamp": ts, "AppId": a, "UserId": u, "InterfaceLuid": 1689399632855040,
                  "L2ProfileId": 0, "BytesSent": s, "BytesRecvd": r} for i, (a, u, ts, s, r) in enumerate(network)]},
    "{D10CA2FE-6FCF-4F6D-848E-B2E99266FA86}": {
        "columns": {"AutoIncId": "Long", "TimeStamp": "DateTime", "AppId": "Long", "UserId": "Long",
                    "NotificationType": "Long", "PayloadSize": "Long", "NetworkType": "Long"},
        "rows": [{"AutoIncId": i + 1, "TimeStamp": ts, "AppId": a, "UserId": u, "NotificationType": 1,
                  "PayloadSize": 512, "NetworkType": 0} for i, (a, u, ts) in enumerate(notes)]},
}}
with open(sys.argv[1], "w", encoding="utf-8") as f:
    json.dump(db, f, indent=1)
PY

q() { printf "'%s'" "${1//\'/\'\\\'\'}"; }
echo "export ProgramData=$(q "$root/ProgramData")"
echo "export PATH=$(q "$sys32:$bridge:$HOME/.dotnet/tools"):\"\$PATH\""
echo "export PSModulePath=$(q "$modules")"
echo "cd $(q "$sys32")"
