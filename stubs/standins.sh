# Sourced by start.sh and test.sh: readies the stand-ins of stubs/ for a run on this machine.
# It links the Windows Installer stand-in at /msiexec.exe (where the program starts it under Mono),
# puts the cmd.exe stand-in first on PATH, starts Xvfb when DISPLAY is unset, and starts the Sentry
# unit stand-in with $1 units, printing to $SENTRY_UNITS_LOG. What it starts ends with the script.
stubs="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
for project in "$stubs/SentryUnits" "$stubs/Recorder"; do
    dotnet build "$project" -nologo -v q -clp:ErrorsOnly
done
ln -sf "$stubs/msiexec.exe" /msiexec.exe
export PATH="$stubs:$PATH"
started=()
trap 'kill "${started[@]}" 2>/dev/null' EXIT
if [ -z "$DISPLAY" ]; then
    rm -f "$stubs/display"
    Xvfb -displayfd 3 -screen 0 1024x768x24 3>"$stubs/display" 2>/dev/null &
    started+=($!)
    while [ ! -s "$stubs/display" ]; do sleep 0.1; done
    export DISPLAY=":$(cat "$stubs/display")"
fi
export SENTRY_UNITS_LOG="$stubs/SentryUnits.log"
mono "$stubs/SentryUnits/bin/Debug/net48/SentryUnits.exe" "$1" >"$SENTRY_UNITS_LOG" 2>&1 &
started+=($!)
while ! grep -q "Sentry units" "$SENTRY_UNITS_LOG"; do sleep 0.1; done
