# Starts the mail tests' server: Debian's aiosmtpd on 127.0.0.1, STARTTLS required (TLSv1 allowed,
# security level 0, as Mono's SmtpClient needs), AUTH checked against one account, mail kept in a
# maildir. FOLDER is made if missing, then a self-signed certificate in it.
# Usage: /usr/bin/python3 mailserver.py PORT FOLDER USER PASSWORD   (mail goes to FOLDER/maildir)
import os, ssl, subprocess, sys, time
from aiosmtpd.controller import Controller
from aiosmtpd.handlers import Mailbox
from aiosmtpd.smtp import AuthResult

port, folder, user, password = int(sys.argv[1]), sys.argv[2], sys.argv[3].encode(), sys.argv[4].encode()
cert, key = os.path.join(folder, 'cert.pem'), os.path.join(folder, 'key.pem')
os.makedirs(folder, exist_ok=True)
subprocess.run(['openssl', 'req', '-x509', '-newkey', 'rsa:2048', '-nodes', '-keyout', key, '-out', cert,
                '-days', '2', '-subj', '/CN=127.0.0.1'], check=True, capture_output=True)
ctx = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
ctx.minimum_version = ssl.TLSVersion.TLSv1
ctx.set_ciphers('DEFAULT:@SECLEVEL=0')
ctx.load_cert_chain(cert, key)

def check(server, session, envelope, mechanism, auth_data):
    return AuthResult(success=(auth_data.login, auth_data.password) == (user, password), handled=False)

Controller(Mailbox(os.path.join(folder, 'maildir')), hostname='127.0.0.1', port=port, tls_context=ctx,
           require_starttls=True, authenticator=check).start()
print('Mail server on 127.0.0.1:%d' % port, flush=True)
while True:
    time.sleep(3600)
