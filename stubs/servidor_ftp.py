#!/usr/bin/python3
# Stand-in for the update server (IIS FTP): serves the folder given as the only
# argument on port 21 to the user and password that mainForm names, lists it in
# IIS's MS-DOS style and answers SIZE in either TYPE, as IIS does.
import os
import sys
import time

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.filesystems import AbstractedFS
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


class ListagemMsDos(AbstractedFS):
    def format_list(self, basedir, listing, ignore_err=True):
        for nome in listing:
            caminho = os.path.join(basedir, nome)
            data = time.strftime('%m-%d-%y  %I:%M%p', time.localtime(os.stat(caminho).st_mtime))
            tamanho = '<DIR>' if os.path.isdir(caminho) else str(os.path.getsize(caminho))
            yield ('%s %20s %s\r\n' % (data, tamanho, nome)).encode('utf8')


class ServidorIis(FTPHandler):
    abstracted_fs = ListagemMsDos

    def ftp_SIZE(self, path):
        tipo, self._current_type = self._current_type, 'i'
        try:
            FTPHandler.ftp_SIZE(self, path)
        finally:
            self._current_type = tipo


usuarios = DummyAuthorizer()
usuarios.add_user('usuario_ftp', 'FTP_PASSWORD_PLACEHOLDER', sys.argv[1], perm='elr')
ServidorIis.authorizer = usuarios
FTPServer(('127.0.0.1', 21), ServidorIis).serve_forever()
