#!/bin/sh
# Starts the SMTP server the notification parts mail through: Debian's python3-aiosmtpd on 127.0.0.1:25, writing
# each message into the maildir given as the argument. The parts send HTML in lines longer than RFC 5321's
# 1000 characters, which aiosmtpd refuses by default, so its line length limit is raised.
exec /usr/bin/python3 -c 'import sys, aiosmtpd.smtp, aiosmtpd.main
aiosmtpd.smtp.SMTP.line_length_limit = 1 << 20
aiosmtpd.main.main(sys.argv[1:])' -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox "$1"
