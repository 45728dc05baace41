#!/bin/sh
# Stand-in for the development environment that the registry value VS7EnvironmentLocation names:
# a host program that can't be had here. It only writes its own command line to standard error,
# as the installer reads and drops standard output.
echo "$0 $*" >&2
