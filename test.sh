#!/bin/bash
# Builds the library, the stand-ins, the example host and the tests, then runs the tests under Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build PmsMGTReportNet4.sln -v q -clp:ErrorsOnly -nologo
export LANG=en_GB.UTF-8 MONO_IOMAP=all
# A window manager gives the report windows focus, as on a desktop (SendKeys needs an active window).
xvfb-run -a -s "-screen 0 1280x1024x24" bash -c 'openbox >/dev/null 2>&1 & sleep 1; exec mono tests/bin/Debug/net48/xunit.console.exe tests/bin/Debug/net48/Tests.dll -noshadow "$@"' - "$@"
