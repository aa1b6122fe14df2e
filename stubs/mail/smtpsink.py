# Stand-in SMTP server on localhost: keeps every message it receives as a file in a folder.
# Usage: python3 smtpsink.py PORT FOLDER (Python 3.11's smtpd and asyncore).
import asyncore, os, smtpd, sys, time


class Sink(smtpd.SMTPServer):
    def process_message(self, peer, mailfrom, rcpttos, data, **kwargs):
        name = os.path.join(sys.argv[2], '%.6f.eml' % time.time())
        with open(name + '.part', 'wb') as f:
            f.write(data if isinstance(data, bytes) else data.encode())
        os.rename(name + '.part', name)
        print('received from %s for %s' % (mailfrom, ', '.join(rcpttos)), flush=True)


Sink(('127.0.0.1', int(sys.argv[1])), None, decode_data=False)
asyncore.loop()
