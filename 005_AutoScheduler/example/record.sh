#!/bin/sh
# Stands in for the program the scheduler starts (003 VDM, or the monitor program): appends the time and each argument to calls.txt.
{ printf '%s' "$(date +%H:%M:%S)"; for a in "$@"; do printf ' [%s]' "$a"; done; printf '\n'; } >> calls.txt
