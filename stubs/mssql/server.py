#!/usr/bin/env python3
"""Stand-in for Microsoft SQL Server holding a Comarch Optima company database.

It is not SQL Server. It speaks enough TDS 7.4 for System.Data.SqlClient (PRELOGIN without
encryption, LOGIN7 with any login, SQL_BATCH) and runs the T-SQL it gets against SQLite: the
Optima tables of data.sql in a database attached as CDN, T-SQL variables, cursors, IF/WHILE
blocks, inline table functions (CREATE OR ALTER FUNCTION, expanded where they are called) and
CDN.TwrGrupa. A batch's last SELECT is its result set; every column goes out as nvarchar(max)
or varbinary(max). Usage: server.py PORT (listens on 127.0.0.1)."""
import os, re, socketserver, sqlite3, struct, sys, threading
from datetime import datetime
from decimal import Decimal, ROUND_HALF_UP

TOKEN = re.compile(r"\s+|--[^\n]*|/\*.*?\*/|(N?'(?:[^']|'')*')|(\[[^\]]*\])|(@@?\w+)|(\d+(?:\.\d+)?)|(\w+)|(<>|<=|>=|!=|.)", re.S)
STARTS = set('select set declare open close deallocate fetch while if begin end else insert update delete create'.split())
BOUNDS = set('select from where and or not when then else as on join inner left right outer cross group by having '
             'order is in like between into set values union all distinct exists over partition asc desc'.split())
COMPARE = {'=', '<>', '!=', '<', '>', '<=', '>=', ','}
FUNCS = {}  # inline table functions: name -> (parameter names, body)
LOCK = threading.Lock()


class Err(Exception):
    pass


class Bracketed(list):
    """A bracketed part of a statement: kind '(' or 'case' (CASE ... END)."""
    def __init__(self, kind):
        super().__init__()
        self.kind = kind


def word(item, *words):
    return isinstance(item, tuple) and item[0] == 'w' and item[1].lower() in words


def tokens(text):
    root = Bracketed('(')
    stack = [root]
    for m in TOKEN.finditer(text):
        s, b, v, n, w, o = m.groups()
        t = ('s', s.lstrip('N')) if s else ('w', b[1:-1]) if b else ('v', v.lower()) if v else \
            ('n', n) if n else ('w', w) if w else ('o', o) if o else None
        if t is None:
            continue
        if t == ('o', '(') or word(t, 'case'):
            stack[-1].append(Bracketed('(' if t[0] == 'o' else 'case'))
            stack.append(stack[-1][-1])
        elif t == ('o', ')') or (word(t, 'end') and stack[-1].kind == 'case'):
            stack.pop()
        else:
            stack[-1].append(t)
    if len(stack) != 1:
        raise Err("Incorrect syntax: unbalanced parentheses or CASE.")
    return root


def split(items, sep=('o', ',')):
    parts = [[]]
    for it in items:
        if it == sep:
            parts.append([])
        else:
            parts[-1].append(it)
    return parts


def raw(items):
    return ' '.join('(' + raw(i) + ')' if isinstance(i, Bracketed) else i[1] for i in items)


def param(var):
    return var.replace('@@', 'g_').replace('@', 'v_')


# ---- T-SQL to SQLite ------------------------------------------------------------------------

def sql(items, sub):
    """T-SQL expression or query text for SQLite; sub maps a function's parameters to its arguments."""
    items, limit = list(items), ''
    if len(items) > 2 and word(items[0], 'select') and word(items[1], 'top'):
        limit = ' LIMIT ' + (sql(items[2], sub) if isinstance(items[2], Bracketed) else items[2][1])
        del items[1:3]
    out, seg = [], []
    for it in items + [None]:
        if it is None or (isinstance(it, tuple) and ((it[0] == 'o' and it[1] in COMPARE) or word(it, *BOUNDS))):
            out.append(plus(seg, sub))
            seg = []
            if it:
                out.append(it[1])
        else:
            seg.append(it)
    return ' '.join(o for o in out if o) + limit


def plus(seg, sub):
    """T-SQL's + joins strings and adds numbers: every + becomes tplus()."""
    parts = [p for i, p in enumerate(split(seg, ('o', '+'))) if p or i]
    return 'tplus(%s)' % ', '.join(emit(p, sub) for p in parts) if len(parts) > 1 else emit(parts[0], sub) if parts else ''


def emit(seg, sub):
    out, i = [], 0
    while i < len(seg):
        it = seg[i]
        nxt = seg[i + 1] if i + 1 < len(seg) else None
        if isinstance(it, Bracketed):
            out.append('(' + sql(it, sub) + ')' if it.kind == '(' else 'CASE ' + sql(it, sub) + ' END')
        elif word(it, 'cast') and isinstance(nxt, Bracketed):
            at = max(j for j, x in enumerate(nxt) if word(x, 'as'))
            out.append("tcast(%s, '%s')" % (sql(nxt[:at], sub), raw(nxt[at + 1:])))
            i += 1
        elif it[0] == 'w' and nxt == ('o', '.') and i + 3 < len(seg) and isinstance(seg[i + 3], Bracketed) and \
                seg[i + 2][1].lower() in set(FUNCS) | {'twrgrupa'}:
            name, args = seg[i + 2][1].lower(), [sql(a, sub) for a in split(seg[i + 3])]
            if name in FUNCS:  # inline table function: its query, with the arguments in place
                names, body = FUNCS[name]
                out.append('(' + sql(body, dict(zip(names, ['(%s)' % a for a in args]))) + ')')
            else:
                out.append('%s(%s)' % (name, ', '.join(args)))
            i += 3
        elif it[0] == 'v':
            out.append(sub.get(it[1], ':' + param(it[1])))
        else:
            out.append('ifnull' if word(it, 'isnull') else it[1])
        i += 1
    return ' '.join(out)


# ---- values -----------------------------------------------------------------------------------

def text(v):
    return ('%.15g' % v) if isinstance(v, float) else v.decode('latin-1') if isinstance(v, bytes) else str(v)


def number(v):
    if isinstance(v, (int, float)):
        return v
    try:
        return int(v) if re.fullmatch(r'\s*-?\d+\s*', v) else float(v)
    except ValueError:
        raise Err("Conversion failed when converting the value '%s' to a number." % v)


def tcast(v, typ):
    """CAST and assignment to a declared variable: decimal(p,s) keeps s decimals as text."""
    typ = typ.lower()
    sizes = re.findall(r'\d+', typ)
    if v is None:
        return None
    if 'char' in typ or 'text' in typ:
        return text(v)[:int(sizes[0])] if sizes else text(v)
    if typ.startswith(('decimal', 'numeric', 'money')):
        scale = int(sizes[1]) if len(sizes) > 1 else 0 if sizes else 4
        return str(Decimal(text(number(v))).quantize(Decimal(1).scaleb(-scale), ROUND_HALF_UP))
    if 'int' in typ or typ == 'bit':
        return int(number(v))
    if typ in ('float', 'real'):
        return float(number(v))
    return v


def tplus(*values):
    """a + b + c, from the left."""
    a = values[0]
    for b in values[1:]:
        a = None if a is None or b is None else a + b if isinstance(a, str) and isinstance(b, str) else number(a) + number(b)
    return a


def twrgrupa(gid, _):
    """CDN.TwrGrupa(group, 0): the group's path of codes from the top, joined by backslashes."""
    path = []
    while gid:
        row = DB.execute('SELECT TwG_Kod, TwG_GrONumer FROM CDN.TwrGrupy WHERE TwG_GIDNumer = ?', (gid,)).fetchone()
        if not row:
            break
        path.insert(0, row[0])
        gid = row[1]
    return '\\'.join(path)


# ---- statements -------------------------------------------------------------------------------

def end_of(items, i):
    """Index after the statement that starts at items[i]."""
    first, j = items[i][1].lower(), i + 1
    allow = {'insert': 'select', 'update': 'set'}.get(first, 'select' if word(items[i + 2] if i + 2 < len(items) else None, 'cursor') else None)
    while j < len(items) and items[j] != ('o', ';'):
        if word(items[j], 'values'):
            allow = None
        if isinstance(items[j], tuple) and items[j][0] == 'w' and items[j][1].lower() in STARTS:
            low = items[j][1].lower()
            if low == allow:
                allow = None
            elif not (low == 'select' and word(items[j - 1], 'union', 'all', 'except', 'intersect')):
                break
        j += 1
    return j


def parse(items, i):
    """(statement, index after it) for the statement at items[i]."""
    it = items[i]
    k = it[1].lower() if isinstance(it, tuple) else ''
    if it == ('o', ';'):
        return ('block', []), i + 1
    if k == 'begin':
        body, i = [], i + 1
        while not word(items[i], 'end'):
            st, i = parse(items, i)
            body.append(st)
        return ('block', body), i + 1
    if k in ('if', 'while'):
        j = i + 1
        while not (isinstance(items[j], tuple) and items[j][0] == 'w' and items[j][1].lower() in STARTS):
            j += 1
        body, n = parse(items, j)
        other = None
        if k == 'if' and n < len(items) and word(items[n], 'else'):
            other, n = parse(items, n + 1)
        return (k, items[i + 1:j], body, other), n
    if k == 'create':
        f = next(j for j, x in enumerate(items) if word(x, 'function'))
        p = next(j for j in range(f, len(items)) if isinstance(items[j], Bracketed))
        body = items[next(j for j, x in enumerate(items) if word(x, 'return')) + 1:]
        body = body[0] if len(body) == 1 and isinstance(body[0], Bracketed) else body
        FUNCS[items[p - 1][1].lower()] = ([a[0][1] for a in split(items[p])], body)
        return ('block', []), len(items)
    if k not in STARTS:
        raise Err("Incorrect syntax near '%s'." % raw([it]))
    j = end_of(items, i)
    return (k, items[i + 1:j]), j


class Batch:
    def __init__(self):
        self.p, self.types, self.cursors = {'g_fetch_status': -1}, {}, {}
        self.result, self.count = None, 0

    def query(self, items):
        return DB.execute(sql(items, {}), self.p)

    def value(self, items):
        return DB.execute('SELECT ' + sql(items, {}), self.p).fetchone()[0]

    def set(self, var, v):
        if var not in self.types:
            raise Err('Must declare the scalar variable "%s".' % var)
        self.p[param(var)] = tcast(v, self.types[var])

    def run(self, st):
        k, a = st[0], st[1]
        if k == 'block':
            for s in a:
                self.run(s)
        elif k in ('if', 'while'):
            cond = Bracketed('case')
            cond += [('w', 'when')] + a + [('w', 'then'), ('n', '1'), ('w', 'else'), ('n', '0')]
            if k == 'if':
                if self.value([cond]):
                    self.run(st[2])
                elif st[3]:
                    self.run(st[3])
            while k == 'while' and self.value([cond]):
                self.run(st[2])
        elif k == 'declare' and len(a) > 1 and word(a[1], 'cursor'):
            name = a[0][1].lower()
            if name in self.cursors:
                raise Err("A cursor with the name '%s' already exists." % a[0][1])
            self.cursors[name] = [a[3:], None]
        elif k == 'declare':
            for d in split(a):
                eq = d.index(('o', '=')) if ('o', '=') in d else len(d)
                if d[0][1] not in self.types or eq < len(d):  # a DECLARE with a value assigns each time
                    self.types[d[0][1]] = raw(d[2 if word(d[1], 'as') else 1:eq])
                    self.set(d[0][1], self.value(d[eq + 1:]) if eq < len(d) else None)
        elif k == 'set':
            if a and a[0][0] == 'v':
                self.set(a[0][1], self.value(a[2:]))
        elif k in ('open', 'fetch', 'close', 'deallocate'):
            name = a[next(j for j, x in enumerate(a) if word(x, 'into')) - 1 if k == 'fetch' else 0][1].lower()
            if name not in self.cursors:
                raise Err("A cursor with the name '%s' does not exist." % name)
            cursor = self.cursors[name]
            if k == 'open':
                cursor[1] = self.query(cursor[0]).fetchall()
            elif k == 'fetch':
                rows = cursor[1]
                self.p['g_fetch_status'] = 0 if rows else -1
                if rows:
                    for var, v in zip([x[1] for x in a if x[0] == 'v'], rows.pop(0)):
                        self.set(var, v)
            elif k == 'close':
                cursor[1] = None
            else:
                del self.cursors[name]
        elif k == 'select':
            end = next((j for j, x in enumerate(a) if word(x, 'from')), len(a))
            columns = split(a[:end])
            if a and isinstance(a[0], tuple) and a[0][0] == 'v' and a[1:2] == [('o', '=')]:  # SELECT @v = ...: the last row assigns
                exprs = []
                for c in columns:
                    exprs += c[2:] + [('o', ',')]
                rows = self.query([('w', 'select')] + exprs[:-1] + a[end:]).fetchall()
                for c, v in zip(columns, rows[-1] if rows else []):
                    self.set(c[0][1], v)
            else:
                c = self.query([('w', 'select')] + a)
                self.result = ([d[0] if re.fullmatch(r'\w{1,128}', d[0]) else '' for d in c.description], c.fetchall())
        else:  # INSERT, UPDATE, DELETE
            self.count = self.query([('w', k)] + a).rowcount


# ---- TDS --------------------------------------------------------------------------------------

def bvarchar(s):
    return bytes([len(s)]) + s.encode('utf-16-le')


def done(status, count):
    return struct.pack('<BHHQ', 0xFD, status, 0xC1, count)


def result(names, rows):
    binary = [any(isinstance(r[i], bytes) for r in rows) for i in range(len(names))]
    out = struct.pack('<BH', 0x81, len(names))
    for name, b in zip(names, binary):
        out += struct.pack('<IH', 0, 1) + (b'\xA5\xFF\xFF' if b else b'\xE7\xFF\xFF\x09\x04\xD0\x00\x34') + bvarchar(name)
    for r in rows:
        out += b'\xD1'
        for v, b in zip(r, binary):
            d = None if v is None else v if b else text(v).encode('utf-16-le')
            out += b'\xFF' * 8 if d is None else struct.pack('<Q', len(d)) + (struct.pack('<I', len(d)) + d if d else b'') + b'\0' * 4
    return out + done(0x10, len(rows))


def error(message):
    body = struct.pack('<iBBH', 50000, 1, 16, len(message)) + message.encode('utf-16-le') + bvarchar('mssql-stub') + bvarchar('') + struct.pack('<i', 1)
    return struct.pack('<BH', 0xAA, len(body)) + body + done(2, 0)


def execute(text_):
    with LOCK:
        batch, items, i = Batch(), tokens(text_), 0
        try:
            while i < len(items):
                st, i = parse(items, i)
                batch.run(st)
        except (Err, sqlite3.Error, IndexError, StopIteration, ValueError, KeyError) as e:
            return error(str(e) or 'Incorrect syntax.')
        return result(*batch.result) if batch.result else done(0x10, batch.count)


PRELOGIN = struct.pack('>BHHBHHBHHB', 0, 16, 6, 1, 22, 1, 2, 23, 1, 0xFF) + bytes([15, 0, 7, 0xD0, 0, 0, 2, 0])
ACK = bytes([1, 0x74, 0, 0, 4]) + bvarchar('Microsoft SQL Server') + bytes([15, 0, 7, 0xD0])
LOGIN = struct.pack('<BH', 0xAD, len(ACK)) + ACK + done(0, 0)


class Handler(socketserver.BaseRequestHandler):
    def read(self, n):
        data = b''
        while len(data) < n:
            part = self.request.recv(n - len(data))
            if not part:
                raise EOFError
            data += part
        return data

    def handle(self):
        try:
            while True:
                data, status = b'', 0
                while not status & 1:
                    kind, status, length = struct.unpack('>BBH', self.read(8)[:4])
                    data += self.read(length - 8)
                reply = PRELOGIN if kind == 0x12 else LOGIN if kind == 0x10 else done(0x20, 0) if kind == 6 else \
                    execute(data[struct.unpack('<I', data[:4])[0]:].decode('utf-16-le')) if kind == 1 else error('Not supported.')
                for i in range(0, len(reply), 4088):
                    part = reply[i:i + 4088]
                    self.request.sendall(struct.pack('>BBHHBB', 4, i + 4088 >= len(reply), len(part) + 8, 0, 1, 0) + part)
        except (EOFError, ConnectionError):
            pass


DB = sqlite3.connect(':memory:', check_same_thread=False, isolation_level=None)
DB.execute("ATTACH ':memory:' AS CDN")
DB.executescript(open(os.path.join(os.path.dirname(os.path.abspath(__file__)), 'data.sql'), encoding='utf-8').read())
DB.create_function('tplus', -1, tplus)
DB.create_function('tcast', 2, tcast)
DB.create_function('twrgrupa', 2, twrgrupa)
DB.create_function('getdate', 0, lambda: datetime.now().strftime('%Y-%m-%d %H:%M:%S'))

if __name__ == '__main__':
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    socketserver.ThreadingTCPServer.daemon_threads = True
    socketserver.ThreadingTCPServer(('127.0.0.1', int(sys.argv[1])), Handler).serve_forever()
