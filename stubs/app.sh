#!/bin/sh
# Stand-in for the application that tora3aux.exe starts: prints its folder and arguments.
echo "app.sh started in $(pwd) with $# arguments:"
for a in "$@"; do echo "  [$a]"; done
