#!/bin/bash
# Builds every part and both test projects, runs all tests under Mono (in Xvfb, for the forms),
# and ends with one line "N passed, N failed".
cd "$(dirname "$0")" || exit 1
export MONO_IOMAP=all
dotnet build Program.slnx -nologo -v q -clp:ErrorsOnly || exit 1
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# The tests get a registry of their own (Mono keeps HKLM in MONO_REGISTRY_PATH, HKCU under HOME).
export MONO_REGISTRY_PATH="$(mktemp -d)" HOME="$(mktemp -d)"
cd bin || exit 1
code=0
rm -f VBTests.xml CSTests.xml
# One runner a test assembly (two in one Mono process crash the runner), both in one X server
# that stays up between them (-noreset), so the second does not meet a server still starting or resetting.
xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" bash -c 'code=0
for t in VBTests CSTests; do
  mono "$0" $t.dll -noshadow -xml $t.xml || code=1
done
exit $code' "$runner" || code=1
passed=$(cat VBTests.xml CSTests.xml 2>/dev/null | grep -o '<assembly [^>]*' | grep -o ' passed="[0-9]*"' | grep -o '[0-9]*' | paste -sd+ | bc)
failed=$(cat VBTests.xml CSTests.xml 2>/dev/null | grep -o '<assembly [^>]*' | grep -o ' failed="[0-9]*"' | grep -o '[0-9]*' | paste -sd+ | bc)
echo "${passed:-0} passed, ${failed:-0} failed"
[ "$code" = 0 ] && [ -n "$passed" ]
