#!/bin/bash
# Builds everything and runs every test under Mono, Windows Forms on a virtual X display. Each run
# starts from new databases.
set -o pipefail
cd "$(dirname "$0")"
dotnet build Automation.slnx || exit 1
rm -rf */Tests/bin/Debug/Data */Tests/bin/Debug/server
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
xvfb-run -a env MONO_IOMAP=all mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    alphaFrameWork/Tests/bin/Debug/alphaFrameWork.Tests.dll \
    AutomationClassLibrary/Tests/bin/Debug/AutomationClassLibrary.Tests.dll \
    AutomationSocketServer/Tests/bin/Debug/AutomationSocketServer.Tests.dll \
    CustomClassLibrary/Tests/bin/Debug/CustomClassLibrary.Tests.dll \
    -parallel none | tee /tmp/xunit-output.txt
status=$?
awk '/Total: /{gsub(",",""); for(i=1;i<=NF;i++){if($i=="Total:")t+=$(i+1); if($i=="Failed:"||$i=="Errors:")f+=$(i+1)}} END{print "tests: " t-f " passed, " f+0 " failed"}' /tmp/xunit-output.txt
exit $status
