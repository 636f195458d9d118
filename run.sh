#!/usr/bin/env bash
# Starts the upgrade program as its users run it, against a fresh stand-in COSS machine (stubs/machine.sh).
#   ./run.sh [VARIANT [DIR [PORT]]]   VARIANT as for stubs/machine.sh; DIR /tmp/coss-machine; PORT 8082
# Builds the program and the stand-ins, lays out the machine, serves the download (python3's http.server on
# loopback, reached through http_proxy), runs the program from DIR/coss/Upgrade and waits for it (ten minutes
# at most), ends what it started by process id, and prints the exit code and the log's path. Without $DISPLAY
# it runs under xvfb-run and answers the program's message boxes as a user would, printing each one's text.
set -u
if [ -z "${DISPLAY:-}" ]; then ANSWER=1 exec xvfb-run -a bash "$0" "$@"; fi
top=$(dirname "$(realpath "$0")")
variant=${1:-plain} m=$(realpath -m "${2:-/tmp/coss-machine}") port=${3:-8082} web=18082
for project in src stubs/SqlServer; do
  dotnet build "$top/$project" -nologo -v q > /dev/null || { echo "build of $project failed"; exit 2; }
done
bash "$top/stubs/machine.sh" "$m" "$port" "$variant" || exit 2
python3 -m http.server $web -b 127.0.0.1 -d "$m/www" > /dev/null 2>&1 &
server=$!
cd "$m/coss/Upgrade"
env MONO_IOMAP=all MONO_REGISTRY_PATH="$m/registry" "ProgramFiles(x86)=$m/pf" http_proxy=http://127.0.0.1:$web \
  mono "$top/src/bin/Debug/net48/SQLExpr2014Upgrade.exe" > "$m/program.out" 2>&1 &
program=$!
for ((second = 0; second < 600; second++)); do
  kill -0 $program 2> /dev/null || break
  if [ -z "${window:-}" ] && xdotool search --onlyvisible --name '^SQL Express Upgrade$' > /dev/null 2>&1; then
    window=1 && echo "window: SQL Express Upgrade"
  fi
  box=$(xdotool search --onlyvisible --name '^SQL2014Upgrade$' 2> /dev/null | head -1)
  if [ -n "${ANSWER:-}" ] && [ -n "$box" ]; then
    for try in 1 2 3 4 5; do # copied from the box with Ctrl+C, as on Windows
      xdotool windowfocus --sync $box key ctrl+c sleep 1 2> /dev/null
      text=$(timeout 5 xclip -selection clipboard -o 2> /dev/null | awk '/^-+$/ { part++; next } part == 2')
      [ -n "$text" ] && break
    done
    echo "message: $text"
    xdotool key --window $box Return 2> /dev/null
  fi
  sleep 1
done
kill $program 2> /dev/null
wait $program
code=$?
kill $server
bash "$top/stubs/machine.sh" stop "$m"
echo "exit code: $code"
echo "log: $m/coss/Install/Logs/SQL2014Upgrade.log"
