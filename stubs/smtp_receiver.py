"""Stands in for the SMTP server that the Cimera server's MessagingManager sends its mail to
(appSetting MessagingSMTPServer, port from system.net/mailSettings). Python 3.11's standard smtpd
module accepts every message on HOST:PORT and prints it, decoded, to standard output:

    TO: <envelope recipients, comma separated>
    SUBJECT: <subject>
    <body lines>
    .

Run: python3 smtp_receiver.py [HOST] [PORT]   (defaults 127.0.0.1 2525); stop it with Ctrl+C.
"""
import asyncore
import email
import email.policy
import smtpd
import sys


class Receiver(smtpd.SMTPServer):
    def process_message(self, peer, mailfrom, rcpttos, data, **kwargs):
        message = email.message_from_bytes(data, policy=email.policy.default)
        print('TO: ' + ', '.join(rcpttos))
        print('SUBJECT: ' + str(message['Subject']))
        print(message.get_body().get_content().rstrip('\r\n'))
        print('.', flush=True)


if __name__ == '__main__':
    host = sys.argv[1] if len(sys.argv) > 1 else '127.0.0.1'
    port = int(sys.argv[2]) if len(sys.argv) > 2 else 2525
    Receiver((host, port), None, decode_data=False)
    print('SMTP receiver ready at %s:%d' % (host, port), flush=True)
    try:
        asyncore.loop()
    except KeyboardInterrupt:
        pass
