#!/usr/bin/env bash
# Runs the example on the sample configuration with the writer given (Text, HTML, PDF or Debug)
# and the stand-ins of stubs/: the SQL Server stand-in on 127.0.0.1:14330 (stopped after), the
# Windows host's sample data, and Mono's event log and registry in a temporary folder.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
tmp=$(mktemp -d)
mono "$here/../stubs/SqlServer/bin/Debug/net48/SystemInfoReporter.Stubs.SqlServer.exe" 14330 "$tmp" >/dev/null &
sql=$!
trap 'kill $sql; rm -rf "$tmp"' EXIT
: > "$tmp/master.db"
cp -r "$here/registry" "$tmp/registry"
export WINDOWS_HOST_DATA="$here/../stubs/WindowsHost/windows-host.xml"
export MONO_EVENTLOG_TYPE="local:$tmp/eventlog"
export MONO_REGISTRY_PATH="$tmp/registry"
export MONO_TRACE_LISTENER=Console.Out
until (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; do sleep 0.2; done
mono "$here/bin/Debug/net48/SystemInfoReporter.Example.exe" "$here/SystemInfoReporter.xml" "${1:-}"
