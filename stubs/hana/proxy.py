#!/usr/bin/env python3
# Stands in for: the SAP HANA server's SQL port. Listens where MariaDB's ODBC driver connects
# (127.0.0.1:3306; it reads no SERVERNODE), relays the MariaDB protocol to the stand-in's MariaDB
# over its socket and rewrites, in each statement the client sends
# (COM_QUERY, COM_STMT_PREPARE), only the HANA forms MariaDB cannot read (MAPS below).
# Usage: proxy.py <MariaDB socket>   (port: $HANA_PORT, default 3306)
import os, re, socket, sys, threading

MAPS = [
    (r'\bCREATE\s+COLUMN\s+TABLE\b', 'CREATE TABLE'),
    (r'\bGENERATED\s+BY\s+DEFAULT\s+AS\s+IDENTITY\s*(\([^()]*\))?', 'AUTO_INCREMENT UNIQUE'),
    (r'\bAS\s+NVARCHAR\s*\(', 'AS NCHAR('),
    # HANA's public synonym PROCEDURES for SYS.PROCEDURES
    (r'\b(FROM|JOIN)\s+PROCEDURES\b(?!\s*\.)', r'\1 SYS.PROCEDURES'),
    # SPEditor sends back the shown definition of an existing procedure: it replaces it
    (r'^(\s*)CREATE\s+PROCEDURE\b', r'\1CREATE OR REPLACE PROCEDURE'),
]
MAPS = [(re.compile(p, re.I), r) for p, r in MAPS]


# HANA folds unquoted identifiers to upper case, so the columns of a table it creates are named in
# upper case (a reader's GetName gives "PATHTOXML"); MariaDB keeps them as written.
CREATE_TABLE = re.compile(r'^(\s*CREATE\s+(?:COLUMN\s+)?TABLE\s+[^(]*\()(.*)$', re.I | re.S)
WORD = re.compile(r'"[^"]*"|\'[^\']*\'|[A-Za-z_][A-Za-z0-9_]*')
# HANA's SELECT TOP n (one statement): MariaDB's LIMIT n at its end
TOP = re.compile(r'^(\s*SELECT\s+)TOP\s+(\d+)\s+(.*?)\s*;?\s*$', re.I | re.S)
# HANA's UPDATE t SET ... FROM a, b WHERE ...: MariaDB's UPDATE a, b SET ... WHERE ... (t joins the
# list unless it is in it). Matched on a copy with strings and parentheses blanked out.
UPDATE_FROM = re.compile(r'^(\s*UPDATE\s+)(\S+)\s+(SET\s.*?)\s+FROM\s+(.*?)(\s+WHERE\s.*)?$', re.I | re.S)
NESTED = re.compile(r"'[^']*'|\([^()]*\)")
UPDATE = re.compile(r'\s*UPDATE\s', re.I)


def update_from(sql):
    if not UPDATE.match(sql):
        return sql
    blank, n = sql, 1
    while n:
        blank, n = NESTED.subn(lambda w: '_' * len(w.group(0)), blank)
    m = UPDATE_FROM.match(blank)
    if not m:
        return sql
    part = lambda i: sql[m.start(i):m.end(i)] if m.start(i) >= 0 else ''
    names = [n.strip().replace('"', '').upper() for n in part(4).split(',')]
    tables = part(4) if part(2).replace('"', '').upper() in names else part(2) + ', ' + part(4)
    return part(1) + tables + ' ' + part(3) + part(5)


def map_sql(sql):
    for p, r in MAPS:
        sql = p.sub(r, sql)
    m = CREATE_TABLE.match(sql)
    if m:
        sql = m.group(1) + WORD.sub(lambda w: w.group(0) if w.group(0)[0] in '"\'' else w.group(0).upper(), m.group(2))
    sql = TOP.sub(r'\1\3 LIMIT \2', sql)
    sql = update_from(sql)
    return sql


def read(sock, n):
    buf = b''
    while len(buf) < n:
        part = sock.recv(n - len(buf))
        if not part:
            raise EOFError
        buf += part
    return buf


def shutdown(*socks):
    for s in socks:
        try:
            s.shutdown(socket.SHUT_RDWR)
        except OSError:
            pass


def client_to_server(cli, srv):
    try:
        while True:
            head = read(cli, 4)
            size = int.from_bytes(head[:3], 'little')
            body = read(cli, size)
            # seq 0 starts a command; the handshake's packets have other numbers
            if head[3] == 0 and size < 0xffffff and body[:1] in (b'\x03', b'\x16'):
                sql = body[1:].decode('utf-8', 'surrogateescape')
                new = map_sql(sql)
                if new != sql:
                    print('mapped:', new, file=sys.stderr, flush=True)
                    body = body[:1] + new.encode('utf-8', 'surrogateescape')
                    head = len(body).to_bytes(3, 'little') + head[3:]
            srv.sendall(head + body)
    except (EOFError, OSError):
        pass
    finally:
        shutdown(cli, srv)


def server_to_client(srv, cli):
    try:
        while True:
            data = srv.recv(65536)
            if not data:
                break
            cli.sendall(data)
    except OSError:
        pass
    finally:
        shutdown(cli, srv)


def serve(listener, upstream):
    while True:
        cli, _ = listener.accept()
        srv = socket.socket(socket.AF_UNIX)
        try:
            srv.connect(upstream)
        except OSError:
            cli.close()
            continue
        threading.Thread(target=client_to_server, args=(cli, srv), daemon=True).start()
        threading.Thread(target=server_to_client, args=(srv, cli), daemon=True).start()


def main():
    upstream = sys.argv[1]
    tcp = socket.socket()
    tcp.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    tcp.bind(('127.0.0.1', int(os.environ.get('HANA_PORT', '3306'))))
    tcp.listen(64)
    serve(tcp, upstream)


if __name__ == '__main__':
    main()
