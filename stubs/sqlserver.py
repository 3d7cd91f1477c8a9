"""Stand-in for SQL Server: a TDS server that the program's own SqlClient connects to.

It listens on 127.0.0.1, keeps one SQLite file per database (<name>.db in the folder it is given),
checks SQL logins against the user and password it is started with, and answers every request
with results computed by SQLite, after turning the T-SQL that FrmDB and SqlClient send into
SQLite's. It speaks what the program makes it speak: PRELOGIN (no encryption), LOGIN7, SQL
batches, RPC sp_executesql, transaction-manager requests and bulk load. Windows sign-in is not
rebuilt. Python 3 standard library only.

Usage: python3 sqlserver.py FOLDER [--port 1433] [--user Admin] [--password 123]
"""
import argparse
import datetime
import re
import socketserver
import sqlite3
import struct
import zlib

COLLATION = bytes.fromhex("0904d00034")  # Latin1_General_CI_AS
EPOCH = datetime.datetime(1900, 1, 1)
INTN, BITN, FLTN, DATETIMN, NVARCHAR = 0x26, 0x68, 0x6D, 0x6F, 0xE7
BIGBINARY, BIGVARBINARY = 0xAD, 0xA5
DONE_MORE, DONE_ERROR, DONE_COUNT = 0x01, 0x02, 0x10


class SqlError(Exception):
    def __init__(self, number, message, severity=16):
        super().__init__(message)
        self.number, self.severity = number, severity


# ---- T-SQL into SQLite -------------------------------------------------------------------

def bare(name):
    """A table's name without brackets and schema."""
    return re.sub(r"(?i)^dbo\.", "", str(name).replace("[", "").replace("]", ""))


def object_id(name):
    return zlib.crc32(bare(name).lower().encode()) & 0x7FFFFFFF


def to_binary(value, size):
    if value is None:
        return None
    data = value if isinstance(value, bytes) else str(value).encode("utf-16-le")
    return data[:size].ljust(size, b"\0")


def to_nchar(value, size):
    if value is None:
        return None
    text = value.decode("utf-16-le", "replace") if isinstance(value, bytes) else str(value)
    return text[:size].ljust(size)


def split_batch(sql):
    """Statements of a batch: split at semicolons outside quotes, and before SET and EXEC."""
    out = []
    for part in re.split(r";(?=(?:[^']*'[^']*')*[^']*$)", sql):
        for s in re.split(r"(?i)\s(?=SET\s+(?:FMTONLY|NO_BROWSETABLE)\b|exec\s)", part):
            option = re.match(r"(?is)\s*(set\s+\w+\s+(?:on|off))\s+(.*\S)", s)
            out += option.groups() if option else [s.strip()] if s.strip() else []
    return out


def strip_set_targets(sql):
    """UPDATE T SET T.C = ... : SQLite takes no table name before a SET target."""
    m = re.match(r"(?is)\s*update\s+(\[?\w+\]?)\s+set\s", sql)
    if not m:
        return sql
    table, depth, quoted, i = m.group(1).strip("[]"), 0, False, m.end()
    out = sql[:i]
    start = True
    while i < len(sql):
        c = sql[i]
        if c == "'":
            quoted = not quoted
        elif not quoted and c == "(":
            depth += 1
        elif not quoted and c == ")":
            depth -= 1
        elif not quoted and depth == 0 and re.match(r"(?i)where\b", sql[i:]) and sql[i - 1].isspace():
            return out + sql[i:]
        if start and not quoted and depth == 0:
            t = re.match(r"\s*\[?%s\]?\." % re.escape(table), sql[i:], re.I)
            if t:
                i += t.end()
                start = False
                continue
        start = (c == "," and depth == 0 and not quoted) or (start and c.isspace())
        out += c
        i += 1
    return out


def translate(sql, trancount):
    sql = re.sub(r"(?i)\[?dbo\]?\.", "", sql)
    sql = re.sub(r"(?i)@@trancount", str(trancount), sql)
    sql = re.sub(r"(?is)cast\(\s*([^()]+?)\s+as\s+(binary|nchar)\s*\(\s*(\d+)\s*\)\s*\)",
                 lambda m: "_%s(%s, %s)" % (m.group(2).lower(), m.group(1), m.group(3)), sql)
    top = re.match(r"(?is)\s*select\s+top\s+(\d+)\s+(.*)$", sql)
    if top:
        sql = "SELECT %s LIMIT %s" % (top.group(2), top.group(1))
    return strip_set_targets(sql)


# ---- values on the wire ------------------------------------------------------------------

def us_varchar(text):
    return struct.pack("<H", len(text)) + text.encode("utf-16-le")


def b_varchar(text):
    return struct.pack("<B", len(text)) + text.encode("utf-16-le")


def column_type(decl, sample):
    """(TDS type, size) for a SQLite declared type; undeclared columns by their first value."""
    decl = re.sub(r"[\[\]]", "", decl or "").lower()
    size = re.search(r"\((\d+)\)", decl)
    size = int(size.group(1)) if size else None
    if not decl:
        if isinstance(sample, int):
            return INTN, 8 if abs(sample) > 0x7FFFFFFF else 4
        if isinstance(sample, float):
            return FLTN, 8
        if isinstance(sample, bytes):
            return BIGVARBINARY, 8000
        return NVARCHAR, 8000
    if "bigint" in decl:
        return INTN, 8
    if "int" in decl:
        return INTN, 4
    if decl.startswith("bit"):
        return BITN, 1
    if "date" in decl or "time" in decl:
        return DATETIMN, 8
    if any(t in decl for t in ("float", "real", "double", "money", "decimal", "numeric")):
        return FLTN, 8
    if decl.startswith("binary"):
        return BIGBINARY, size or 1
    if "binary" in decl or "image" in decl or "blob" in decl:
        return BIGVARBINARY, 8000
    return NVARCHAR, min(2 * size, 8000) if size else 8000


def type_info(tds, size):
    if tds in (INTN, BITN, FLTN, DATETIMN):
        return bytes([tds, size])
    if tds == NVARCHAR:
        return bytes([tds]) + struct.pack("<H", size) + COLLATION
    return bytes([tds]) + struct.pack("<H", size)


def encode_value(tds, size, value):
    if value is None:
        return b"\0" if tds in (INTN, BITN, FLTN, DATETIMN) else b"\xff\xff"
    if tds == INTN:
        return bytes([size]) + int(value).to_bytes(size, "little", signed=True)
    if tds == BITN:
        return b"\x01" + bytes([1 if value else 0])
    if tds == FLTN:
        return b"\x08" + struct.pack("<d", float(value))
    if tds == DATETIMN:
        when = value if isinstance(value, datetime.datetime) else datetime.datetime.fromisoformat(str(value))
        delta = when - EPOCH
        ticks = round((delta.seconds + delta.microseconds / 1e6) * 300)
        return b"\x08" + struct.pack("<iI", delta.days, ticks)
    if tds == NVARCHAR:
        data = (value.decode("utf-16-le", "replace") if isinstance(value, bytes) else str(value)).encode("utf-16-le")
    else:
        data = value if isinstance(value, bytes) else str(value).encode("utf-16-le")
    return struct.pack("<H", len(data)) + data


class Reader:
    def __init__(self, data, pos=0):
        self.data, self.pos = data, pos

    def take(self, n):
        self.pos += n
        return self.data[self.pos - n:self.pos]

    def unpack(self, fmt):
        return struct.unpack(fmt, self.take(struct.calcsize(fmt)))[0]

    def b_varchar(self):
        return self.take(2 * self.unpack("<B")).decode("utf-16-le")

    def type_info(self):
        """Reads the TYPE_INFO of a type this server declares (SqlClient sends those back)."""
        tds = self.unpack("<B")
        size = self.unpack("<B") if tds in (INTN, BITN, FLTN, DATETIMN) else self.unpack("<H")
        if tds == NVARCHAR:
            self.take(5)
        return tds, size

    def plp(self):
        total = self.unpack("<Q")
        if total == 0xFFFFFFFFFFFFFFFF:
            return None
        out = b""
        while True:
            n = self.unpack("<I")
            if n == 0:
                return out
            out += self.take(n)

    def value(self, tds, size):
        if tds in (INTN, BITN, FLTN, DATETIMN):
            n = self.unpack("<B")
            if n == 0:
                return None
        elif size == 0xFFFF:
            raw = self.plp()
            return raw.decode("utf-16-le") if raw is not None and tds == NVARCHAR else raw
        else:
            n = self.unpack("<H")
            if n == 0xFFFF:
                return None
        raw = self.take(n)
        if tds in (INTN, BITN):
            return int.from_bytes(raw, "little", signed=True)
        if tds == FLTN:
            return struct.unpack("<d" if n == 8 else "<f", raw)[0]
        if tds == DATETIMN:
            days, ticks = struct.unpack("<iI", raw)
            when = EPOCH + datetime.timedelta(days=days, seconds=ticks / 300)
            return when.isoformat(" ", "milliseconds" if when.microsecond else "seconds")
        if tds == NVARCHAR:
            return raw.decode("utf-16-le")
        return raw


# ---- one client ---------------------------------------------------------------------------

class Session(socketserver.BaseRequestHandler):
    def setup(self):
        self.packet_size, self.db, self.fmtonly, self.browse, self.bulk_table = 4096, None, False, False, None

    # packets
    def receive(self):
        kind, data = None, b""
        while True:
            header = self.read_exactly(8)
            if not header:
                return None, None
            kind, status, length = struct.unpack(">BBH", header[:4])
            data += self.read_exactly(length - 8)
            if status & 0x01:
                return kind, data

    def read_exactly(self, n):
        out = b""
        while len(out) < n:
            chunk = self.request.recv(n - len(out))
            if not chunk:
                return b""
            out += chunk
        return out

    def send(self, data, kind=0x04):
        step = self.packet_size - 8
        chunks = [data[i:i + step] for i in range(0, len(data), step)] or [b""]
        for n, chunk in enumerate(chunks):
            last = n == len(chunks) - 1
            self.request.sendall(struct.pack(">BBHHBB", kind, 1 if last else 0, len(chunk) + 8, 0, (n + 1) % 256, 0) + chunk)

    # tokens
    @staticmethod
    def done(status=0, count=0, token=0xFD):
        return struct.pack("<BHHQ", token, status | (DONE_COUNT if count is not None else 0), 0xC1, count or 0)

    @staticmethod
    def error(number, message, severity=16):
        body = struct.pack("<iBB", number, 1, severity) + us_varchar(message) + b_varchar("sqlserver.py") + b_varchar("") + struct.pack("<i", 1)
        return struct.pack("<BH", 0xAA, len(body)) + body

    @staticmethod
    def envchange(kind, new, old):
        body = bytes([kind]) + new + old
        return struct.pack("<BH", 0xE3, len(body)) + body

    def handle(self):
        while True:
            kind, data = self.receive()
            if kind is None:
                break
            try:
                if kind == 0x12:
                    self.send(self.prelogin())
                elif kind == 0x10:
                    reply, ok = self.login(data)
                    self.send(reply)
                    if not ok:
                        break
                elif kind == 0x01:
                    self.send(self.batch(self.skip_headers(data).decode("utf-16-le")))
                elif kind == 0x03:
                    self.send(self.rpc(Reader(data, self.headers_length(data))))
                elif kind == 0x0E:
                    self.send(self.transaction(Reader(data, self.headers_length(data))))
                elif kind == 0x07:
                    self.send(self.bulk_load(Reader(data)))
                elif kind == 0x06:
                    self.send(self.done(0x20, None))
            except SqlError as e:
                self.send(self.error(e.number, str(e), e.severity) + self.done(DONE_ERROR, None))
            except Exception as e:
                self.send(self.error(50000, "%s: %s" % (type(e).__name__, e)) + self.done(DONE_ERROR, None))

    @staticmethod
    def headers_length(data):
        return struct.unpack("<I", data[:4])[0] if len(data) >= 4 and struct.unpack("<I", data[:4])[0] < len(data) else 0

    def skip_headers(self, data):
        return data[self.headers_length(data):]

    def prelogin(self):
        options = [(0x00, bytes([11, 0, 0x0C, 0x38, 0, 0])), (0x01, b"\x02"), (0x02, b"\x00"), (0x03, b"\0\0\0\0"), (0x04, b"\x00")]
        head, body, offset = b"", b"", 5 * len(options) + 1
        for token, value in options:
            head += struct.pack(">BHH", token, offset + len(body), len(value))
            body += value
        return head + b"\xff" + body

    def login(self, data):
        def field(at):
            offset, length = struct.unpack("<HH", data[at:at + 4])
            return data[offset:offset + 2 * length]
        user = field(40).decode("utf-16-le")
        password = bytes(((b ^ 0xA5) << 4 & 0xF0) | ((b ^ 0xA5) >> 4) for b in field(44)).decode("utf-16-le")
        database = field(68).decode("utf-16-le") or "master"
        self.packet_size = max(512, min(struct.unpack("<I", data[8:12])[0] or 4096, 32767))
        if (user, password) != (self.server.user, self.server.password):
            return self.error(18456, "Login failed for user '%s'." % user, 14) + self.done(DONE_ERROR, None), False
        try:
            self.db = sqlite3.connect("file:%s/%s.db?mode=rw" % (self.server.folder, database), uri=True,
                                      isolation_level=None, timeout=60, check_same_thread=False)
        except sqlite3.Error:
            return self.error(4060, 'Cannot open database "%s" requested by the login. The login failed.' % database, 11) + self.done(DONE_ERROR, None), False
        self.db.create_function("object_id", 1, object_id)
        self.db.create_function("_binary", 2, to_binary)
        self.db.create_function("_nchar", 2, to_nchar)
        self.db.execute("CREATE TABLE IF NOT EXISTS sysobjects (id INTEGER PRIMARY KEY, name nvarchar(128), parent_obj int)")
        self.db.execute("CREATE TABLE IF NOT EXISTS syscomments (id int, text nvarchar(4000))")
        ack = b"\x01" + bytes([0x74, 0, 0, 4]) + b_varchar("Microsoft SQL Server") + bytes([11, 0, 0x0C, 0x38])
        reply = (self.envchange(1, b_varchar(database), b_varchar("master"))
                 + self.envchange(7, b"\x05" + COLLATION, b"\x00")
                 + self.envchange(4, b_varchar(str(self.packet_size)), b_varchar("4096"))
                 + struct.pack("<BH", 0xAD, len(ack)) + ack + self.done(0, None))
        return reply, True

    # requests
    def batch(self, sql, params=None, token=0xFD):
        out = b""
        statements = split_batch(sql) if params is None else [sql]
        for n, statement in enumerate(statements):
            more = DONE_MORE if n < len(statements) - 1 else 0
            try:
                result, count = self.execute(statement, params or {})
            except sqlite3.Error as e:
                text = str(e)
                number = 208 if "no such table" in text else 207 if "no such column" in text else 50000
                return out + self.error(number, text) + self.done(DONE_ERROR, None, token)
            out += result + self.done(more, count, token)
        return out

    def execute(self, sql, params):
        set_option = re.match(r"(?i)set\s+(\w+)\s+(on|off)", sql)
        if set_option:
            if set_option.group(1).upper() == "FMTONLY":
                self.fmtonly = set_option.group(2).upper() == "ON"
            elif set_option.group(1).upper() == "NO_BROWSETABLE":
                self.browse = set_option.group(2).upper() == "ON"
            return b"", None
        collations = re.match(r"(?i)exec\s+\.*sp_tablecollations_\d+\s+N?'(.*)'", sql)
        if collations:
            table = bare(collations.group(1))
            rows = [(c[0] + 1, c[1], None, "Latin1_General_CI_AS" if column_type(c[2], None)[0] == NVARCHAR else None)
                    for c in self.db.execute("PRAGMA table_info('%s')" % table)]
            return self.result(["colid", "name", "tds_collation", "collation_name"], rows, {
                "colid": ("int", False), "name": ("nvarchar(128)", False), "tds_collation": ("binary(5)", False), "collation_name": ("nvarchar(128)", False)}), len(rows)
        bulk = re.match(r"(?is)insert\s+bulk\s+([\w\[\]\.]+)", sql)
        if bulk:
            self.bulk_table = bare(bulk.group(1))
            return b"", None
        constraint = re.match(r"(?is)alter\s+table\s+\[?(\w+)\]?\s+drop\s+(?!column\b)\[?(\w+)\]?\s*$", sql)
        if constraint:
            if self.db.execute("DELETE FROM sysobjects WHERE name = ?", (constraint.group(2),)).rowcount == 0:
                raise SqlError(3728, "'%s' is not a constraint." % constraint.group(2))
            return b"", None
        sql = translate(sql, 1 if self.db.in_transaction else 0)
        is_select = re.match(r"(?is)\s*select\b", sql)
        if self.fmtonly and not is_select:
            return b"", None
        cursor = self.db.execute(sql, params)
        default = re.match(r"(?is)alter\s+table\s+\[?(\w+)\]?\s+add\s+\[?(\w+)\]?\s.*\bdefault\b", sql)
        if default:
            name = "DF__%s__%s__%08X" % (default.group(1)[:9], default.group(2)[:5], object_id(default.group(1) + default.group(2)))
            self.db.execute("INSERT INTO sysobjects (name, parent_obj) VALUES (?, ?)", (name, object_id(default.group(1))))
        if cursor.description is None:
            return b"", cursor.rowcount if cursor.rowcount >= 0 else None
        rows = [] if self.fmtonly else cursor.fetchall()
        return self.result([d[0] for d in cursor.description], rows, *self.declared(sql)), len(rows)

    def declared(self, sql):
        """Declared type and identity of each column of the table a SELECT reads."""
        table = re.search(r"(?i)\bfrom\s+\[?(\w+)\]?", sql)
        if not table:
            return {}, None
        row = self.db.execute("SELECT sql FROM sqlite_master WHERE type = 'table' AND name = ? COLLATE NOCASE", (table.group(1),)).fetchone()
        autoincrement = row is not None and "AUTOINCREMENT" in row[0].upper()
        return {c[1]: (c[2], autoincrement and c[5] == 1) for c in self.db.execute("PRAGMA table_info('%s')" % table.group(1))}, table.group(1)

    def result(self, names, rows, declared, table=None):
        columns = []
        for i, name in enumerate(names):
            decl, identity = declared.get(name, (None, False))
            tds, size = column_type(decl, next((r[i] for r in rows if r[i] is not None), None))
            columns.append((tds, size, identity))
        meta = struct.pack("<BH", 0x81, len(columns))
        for (tds, size, identity), name in zip(columns, names):
            meta += struct.pack("<IH", 0, 0x11 if identity else 0x09) + type_info(tds, size) + b_varchar(name)
        if self.browse and declared:
            tab = b"\x01" + us_varchar(table)
            meta += struct.pack("<BH", 0xA4, len(tab)) + tab
            info = b"".join(bytes([i + 1, 1 if n in declared else 0, (0x08 if declared.get(n, (0, 0))[1] else 0) | (0 if n in declared else 0x04)]) for i, n in enumerate(names))
            meta += struct.pack("<BH", 0xA5, len(info)) + info
        for row in rows:
            meta += b"\xd1" + b"".join(encode_value(tds, size, v) for (tds, size, _), v in zip(columns, row))
        return meta

    def rpc(self, r):
        length = r.unpack("<H")
        name = ("sp_executesql" if r.unpack("<H") == 10 else "?") if length == 0xFFFF else r.take(2 * length).decode("utf-16-le")
        r.take(2)
        params = []
        while r.pos < len(r.data):
            pname = r.b_varchar()
            r.take(1)
            params.append((pname.lstrip("@"), r.value(*r.type_info())))
        if name.lower() != "sp_executesql":
            raise SqlError(2812, "Could not find stored procedure '%s'." % name)
        out = self.batch(params[0][1], dict(params[2:]), 0xFF)
        return out + struct.pack("<Bi", 0x79, 0) + self.done(0, None, 0xFE)

    def transaction(self, r):
        request = r.unpack("<H")
        descriptor = struct.pack("<Q", 1)
        if request == 5:
            self.db.execute("BEGIN")
            change = self.envchange(8, b"\x08" + descriptor, b"\x00")
        elif request in (7, 8):
            self.db.execute("COMMIT" if request == 7 else "ROLLBACK")
            change = self.envchange(9 if request == 7 else 10, b"\x00", b"\x08" + descriptor)
        else:
            raise SqlError(50000, "Unsupported transaction request %d." % request)
        return change + self.done(0, None)

    def bulk_load(self, r):
        count, columns, names = 0, [], []
        while r.pos < len(r.data):
            token = r.unpack("<B")
            if token == 0x81:
                for _ in range(r.unpack("<H")):
                    r.take(6)
                    columns.append(r.type_info())
                    names.append(r.b_varchar())
            elif token == 0xD1:
                values = [r.value(*c) for c in columns]
                self.db.execute("INSERT INTO [%s] (%s) VALUES (%s)" % (self.bulk_table, ", ".join("[%s]" % n for n in names), ", ".join("?" * len(names))), values)
                count += 1
            else:
                break
        return self.done(0, count)


class Server(socketserver.ThreadingTCPServer):
    daemon_threads = True
    allow_reuse_address = True


def main():
    parser = argparse.ArgumentParser(description="SQL Server stand-in over SQLite files")
    parser.add_argument("folder")
    parser.add_argument("--port", type=int, default=1433)
    parser.add_argument("--user", default="Admin")
    parser.add_argument("--password", default="123")
    args = parser.parse_args()
    server = Server(("127.0.0.1", args.port), Session)
    server.folder, server.user, server.password = args.folder, args.user, args.password
    print("listening on 127.0.0.1,%d" % args.port, flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
