#!/usr/bin/env bash
# Installs what the build and the tests need from Debian's packages, builds, and runs the tests under Mono and Xvfb.
set -eu
cd "$(dirname "$0")"
dpkg -s mono-complete xvfb libgdiplus gss-ntlmssp sqlite3 >/dev/null 2>&1 ||
  { apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-complete xvfb libgdiplus gss-ntlmssp sqlite3; }
dotnet build stubs/SqlServerStub -v q
dotnet build tests -v q
export NTLM_USER_FILE=$PWD/stubs/ntlm_user
xvfb-run -a mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/nunit.consolerunner/3.22.0/tools/nunit3-console.exe" tests/bin/Debug/net48/Tests.dll --inprocess --noresult
