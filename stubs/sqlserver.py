#!/usr/bin/env python3
"""Stand-in for Microsoft SQL Server, for tests and tries of this library only.

It speaks just enough TDS 7.4 for System.Data.SqlClient (pre-login without TLS, login, SQL
batches) and runs each statement on an in-memory sqlite3 database, after rewriting the few
T-SQL forms that the library's queries use and sqlite reads otherwise.
Usage: sqlserver.py PORT FILE.sql...  (the files are run first: the schema, then data)
"""
import re, socketserver, sqlite3, struct, sys, threading

db = sqlite3.connect(':memory:', check_same_thread=False)
lock = threading.Lock()
LIT = re.compile(r"('(?:[^']|'')*')")


def b_varchar(s):
    return bytes([len(s)]) + s.encode('utf-16-le')


def args(sql, i):
    """Splits the arguments of the call whose '(' is at sql[i]; returns them and the end."""
    depth, parts, start, quoted = 0, [], i + 1, False
    for j in range(i, len(sql)):
        c = sql[j]
        if c == "'":
            quoted = not quoted
        elif quoted:
            continue
        elif c == '(':
            depth += 1
        elif c == ')':
            depth -= 1
            if depth == 0:
                return parts + [sql[start:j]], j + 1
        elif c == ',' and depth == 1:
            parts.append(sql[start:j])
            start = j + 1
    raise ValueError('unbalanced parentheses')


def rewrite(sql):
    """T-SQL to sqlite: ISNULL, CONVERT(VARCHAR, x, 103) and + beside a string literal."""
    pieces = LIT.split(sql)
    for k in range(0, len(pieces), 2):
        p = re.sub(r'\bISNULL\s*\(', 'IFNULL(', pieces[k], flags=re.I)
        if k > 0:
            p = re.sub(r'^\s*\+', ' ||', p)
        if k + 1 < len(pieces):
            p = re.sub(r'\+\s*$', '|| ', p)
        pieces[k] = p
    sql = ''.join(pieces)
    while True:
        m = re.search(r'\bCONVERT\s*\(', sql, re.I)
        if not m:
            return sql
        a, end = args(sql, m.end() - 1)
        if len(a) != 3 or a[2].strip() != '103':
            raise ValueError('CONVERT is only known with style 103')
        sql = sql[:m.start()] + "strftime('%%d/%%m/%%Y', %s)" % a[1] + sql[end:]


def statements(batch):
    pieces = LIT.split(batch)
    out, cur = [], ''
    for k, p in enumerate(pieces):
        if k % 2:
            cur += p
            continue
        parts = p.split(';')
        for q in parts[:-1]:
            out.append(cur + q)
            cur = ''
        cur += parts[-1]
    return [s for s in out + [cur] if s.strip()]


def done(status, count=0):
    return b'\xfd' + struct.pack('<HHQ', status, 0, count)


def result(cur):
    """COLMETADATA and ROW tokens of a result, each column typed from its values."""
    rows = cur.fetchall()
    meta = struct.pack('<H', len(cur.description))
    kinds = []
    for i, d in enumerate(cur.description):
        vals = [r[i] for r in rows if r[i] is not None]
        if vals and all(isinstance(v, int) for v in vals):
            size = 4 if all(-2**31 <= v < 2**31 for v in vals) else 8
            kinds.append(('<i' if size == 4 else '<q', size))
            meta += struct.pack('<IHBB', 0, 1, 0x26, size)
        elif vals and all(isinstance(v, (int, float)) for v in vals):
            kinds.append(('<d', 8))
            meta += struct.pack('<IHBB', 0, 1, 0x6D, 8)
        else:
            kinds.append(None)
            meta += struct.pack('<IHBH', 0, 1, 0xE7, 8000) + b'\x09\x04\xd0\x00\x34'
        meta += b_varchar(d[0])
    out = b'\x81' + meta
    for r in rows:
        out += b'\xd1'
        for v, kind in zip(r, kinds):
            if kind is None:
                t = None if v is None else str(v).encode('utf-16-le')
                out += b'\xff\xff' if t is None else struct.pack('<H', len(t)) + t
            elif v is None:
                out += b'\x00'
            else:
                out += bytes([kind[1]]) + struct.pack(kind[0], v)
    return out, len(rows)


def run(batch):
    out = b''
    sqls = statements(batch)
    for n, s in enumerate(sqls):
        more = 1 if n + 1 < len(sqls) else 0
        try:
            with lock:
                cur = db.execute(rewrite(s))
                if cur.description:
                    tokens, count = result(cur)
                else:
                    tokens, count = b'', max(cur.rowcount, 0)
                db.commit()
            out += tokens + done(0x10 | more, count)
        except (sqlite3.Error, ValueError) as e:
            msg = str(e)
            out += b'\xaa' + struct.pack('<H', 14 + 2 * len(msg)) + struct.pack('<iBBH', 50000, 1, 16, len(msg))
            out += msg.encode('utf-16-le') + b'\x00\x00' + struct.pack('<i', 1)
            out += done(0x02 | more)
    return out


class Handler(socketserver.BaseRequestHandler):
    def read(self, n):
        data = b''
        while len(data) < n:
            chunk = self.request.recv(n - len(data))
            if not chunk:
                raise EOFError
            data += chunk
        return data

    def message(self):
        kind, payload, status = None, b'', 0
        while not status & 1:
            kind, status, length = struct.unpack('>BBH', self.read(8)[:4])
            payload += self.read(length - 8)
        return kind, payload

    def send(self, payload):
        for n, i in enumerate(range(0, len(payload), 4088)):
            part = payload[i:i + 4088]
            last = 1 if i + 4088 >= len(payload) else 0
            self.request.sendall(struct.pack('>BBHHBB', 4, last, len(part) + 8, 0, n + 1, 0) + part)

    def handle(self):
        try:
            while True:
                kind, payload = self.message()
                if kind == 0x12:    # pre-login: version, then encryption not supported
                    self.send(b'\x00\x00\x0b\x00\x06\x01\x00\x11\x00\x01\xff'
                              b'\x10\x00\x00\x00\x00\x00\x02')
                elif kind == 0x10:  # login
                    ack = b'\x01\x74\x00\x00\x04' + b_varchar('sqlserver.py') + b'\x01\x00\x00\x00'
                    self.send(b'\xad' + struct.pack('<H', len(ack)) + ack + done(0))
                elif kind == 0x01:  # SQL batch, after its ALL_HEADERS
                    skip = struct.unpack('<I', payload[:4])[0]
                    self.send(run(payload[skip:].decode('utf-16-le')))
        except (EOFError, ConnectionError):
            pass


if __name__ == '__main__':
    for name in sys.argv[2:]:
        for s in statements(open(name, encoding='utf-8').read()):
            db.execute(rewrite(s))
    db.commit()
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    server = socketserver.ThreadingTCPServer(('127.0.0.1', int(sys.argv[1])), Handler)
    server.daemon_threads = True
    print('SQL Server stand-in listening on 127.0.0.1:%s' % sys.argv[1], flush=True)
    server.serve_forever()
