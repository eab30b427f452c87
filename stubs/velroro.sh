#!/bin/sh
# Stand-in for the accounting program velroro, a host that is not rebuilt here. The reader only
# asks whether a process named velroro runs, and Mono names a process after the file that it
# runs, so this runs a copy of sleep named velroro until it is ended.
cp /bin/sleep "${TMPDIR:-/tmp}/velroro" && exec "${TMPDIR:-/tmp}/velroro" infinity
