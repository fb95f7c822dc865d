#!/bin/sh
# Stand-in for the scanner driver's installer: installs nothing and prints the arguments it was given.
echo "setup.bat $*"
