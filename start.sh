#!/usr/bin/env bash
# Starts the sign-in window under Mono (under Xvfb when there is no display), with the SQL Server stand-in
# in stubs/ on the databases in data/ when nothing listens on 127.0.0.1:1433.
set -eu
cd "$(dirname "$0")"
export NTLM_USER_FILE=$PWD/stubs/ntlm_user
dotnet build src -v q
if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  dotnet build stubs/SqlServerStub -v q
  mkdir -p data
  mono stubs/SqlServerStub/bin/Debug/net48/SqlServerStub.exe data &
  sleep 2
fi
if [ -n "${DISPLAY:-}" ]; then mono src/bin/Debug/net48/WindowsApplication1.exe; else xvfb-run -a mono src/bin/Debug/net48/WindowsApplication1.exe; fi
