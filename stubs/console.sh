#!/usr/bin/env bash
# Stand-in for the lighting console's telnet port, a device that is not rebuilt here. It listens on
# 127.0.0.1 port 11123, sends each line it receives straight back, and logs both directions
# (socat -v, to standard error). Debian's socat does the work.
exec socat -v TCP-LISTEN:11123,bind=127.0.0.1,reuseaddr,fork EXEC:cat
