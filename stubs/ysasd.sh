#!/bin/sh
# Stand-in for YSAS-D, the diagnostics tool the service client launches after a login (another
# program, not here): it runs until it is closed (killed), as the tool's window would.
exec sleep infinity
