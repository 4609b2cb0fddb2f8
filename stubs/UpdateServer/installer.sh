#!/bin/sh
# Update server stand-in: the "installer" it serves. It installs nothing; it only
# records that it ran, appending one line (date and its arguments) to the file
# named by $INSTALLER_LOG, or /tmp/ixmebex-installer.log.
LOG="${INSTALLER_LOG:-/tmp/ixmebex-installer.log}"
echo "$(date '+%Y-%m-%dT%H:%M:%S%z') installer ran: $*" >> "$LOG"
exit 0
