# Servidor FTP de las pruebas (pyftpdlib de Debian) en 127.0.0.1, puerto libre que escribe al
# arrancar. Como muchos servidores, responde SIZE también en modo ASCII, que es como lo pide Mono.
import logging
import sys
from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


class Manejador(FTPHandler):
    def ftp_SIZE(self, path):
        self._current_type = 'i'
        return FTPHandler.ftp_SIZE(self, path)


autorizador = DummyAuthorizer()
autorizador.add_user(sys.argv[2], sys.argv[3], sys.argv[1])
Manejador.authorizer = autorizador
logging.basicConfig(level=logging.ERROR)
servidor = FTPServer(('127.0.0.1', 0), Manejador)
print(servidor.address[1], flush=True)
servidor.serve_forever()
