#!/bin/sh
# Starts SimpleCoverSheet (004) from out/ under Mono. Without a display it runs in its own Xvfb.
# Arguments go to the program: [file.xcs|http://url] [/print] [/pdf:out.pdf] [/hide]
#                              [/field:value]... [/groupby:column] [/verbose[:log]]
cd "$(dirname "$0")/out" || exit 1
# Printing goes to the default CUPS queue: as root, start cupsd and add the cups-pdf queue if missing.
[ "$(id -u)" = 0 ] && sh ../scripts/cups-setup.sh >/dev/null 2>&1
export MONO_IOMAP=all
if [ -n "$DISPLAY" ]; then
    exec mono SimpleCoverSheet.exe "$@"
else
    exec xvfb-run -a -s "-screen 0 1280x1024x24" mono SimpleCoverSheet.exe "$@"
fi
