#!/usr/bin/env python3
"""Stand-in for SQL Server, for development and tests only.

A plain TDS 7.4 listener on 127.0.0.1 that answers what System.Data.SqlClient sends (pre-login
without encryption, login, SQL batches, sp_executesql with parameters) and runs every statement on a
SQLite file. Result sets, row counts and errors (as SqlException) come from SQLite.

usage: server.py PORT DATABASE [SCHEMA]   (SCHEMA is run when DATABASE does not exist yet)
"""
import datetime, os, re, socketserver, sqlite3, struct, sys, uuid

COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])


def packets(kind, payload, size=8000):
    out, chunk = b"", size - 8
    pieces = [payload[i:i + chunk] for i in range(0, len(payload), chunk)] or [b""]
    for n, piece in enumerate(pieces):
        last = n == len(pieces) - 1
        out += struct.pack(">BBHHBB", kind, 1 if last else 0, len(piece) + 8, 0, (n + 1) % 256, 0) + piece
    return out


def us_varchar(text):
    return struct.pack("<H", len(text)) + text.encode("utf-16-le")


def b_varchar(text):
    return struct.pack("<B", len(text)) + text.encode("utf-16-le")


def done(status=0, command=0, count=0):
    return struct.pack("<BHHQ", 0xFD, status, command, count)


def error(message):
    body = struct.pack("<iBB", 50000, 1, 16) + us_varchar(message) + b_varchar("sqlserver-stand-in") + b_varchar("") + struct.pack("<i", 1)
    return struct.pack("<BH", 0xAA, len(body)) + body


class Reader:
    def __init__(self, data, pos=0):
        self.data, self.pos = data, pos

    def take(self, n):
        value = self.data[self.pos:self.pos + n]
        self.pos += n
        return value

    def unpack(self, fmt):
        return struct.unpack(fmt, self.take(struct.calcsize(fmt)))[0]

    def plp(self):
        if self.unpack("<Q") == 0xFFFFFFFFFFFFFFFF:
            return None
        value = b""
        while True:
            n = self.unpack("<I")
            if n == 0:
                return value
            value += self.take(n)

    def param(self):
        """One RPC parameter: name, status, TYPE_INFO, value."""
        name = self.take(self.unpack("<B") * 2).decode("utf-16-le")
        self.take(1)
        kind = self.unpack("<B")
        if kind in (0x26, 0x68, 0x6D, 0x6F, 0x24):  # INTN BITN FLTN DATETIMN GUID
            self.take(1)
            raw = self.take(self.unpack("<B"))
            if not raw:
                return name, None
            if kind == 0x26:
                return name, int.from_bytes(raw, "little", signed=True)
            if kind == 0x68:
                return name, raw[0]
            if kind == 0x6D:
                return name, struct.unpack("<d" if len(raw) == 8 else "<f", raw)[0]
            if kind == 0x24:
                return name, str(uuid.UUID(bytes_le=raw))
            days, ticks = struct.unpack("<iI", raw) if len(raw) == 8 else struct.unpack("<HH", raw)
            seconds = ticks / 300.0 if len(raw) == 8 else ticks * 60
            moment = datetime.datetime(1900, 1, 1) + datetime.timedelta(days=days, seconds=seconds)
            return name, moment.strftime("%Y-%m-%d %H:%M:%S")
        if kind in (0x6C, 0x6A):  # NUMERICN DECIMALN
            self.take(1)
            scale = self.take(2)[1]
            raw = self.take(self.unpack("<B"))
            if not raw:
                return name, None
            value = int.from_bytes(raw[1:], "little") / (10 ** scale)
            return name, value if raw[0] else -value
        if kind == 0xE7:  # NVARCHAR
            size = self.unpack("<H")
            self.take(5)
            if size == 0xFFFF:
                raw = self.plp()
            else:
                n = self.unpack("<H")
                raw = None if n == 0xFFFF else self.take(n)
            return name, None if raw is None else raw.decode("utf-16-le")
        if kind == 0x63:  # NTEXT
            self.take(4 + 5)
            n = self.unpack("<I")
            return name, None if n == 0xFFFFFFFF else self.take(n).decode("utf-16-le")
        raise ValueError("parameter type 0x%02x is not supported" % kind)


def column_type(declared, values):
    declared = (declared or "").upper()
    if not declared:
        sample = next((v for v in values if v is not None), "")
        declared = {int: "BIGINT", float: "FLOAT"}.get(type(sample), "")
    if "BIT" in declared:
        return "bit"
    if "INT" in declared:
        return "int8" if "BIG" in declared else "int4"
    if any(word in declared for word in ("REAL", "FLOA", "DOUB")):
        return "float"
    return "plp" if any(v is not None and len(str(v)) > 4000 for v in values) else "nvarchar"


def results(cursor, declared):
    names = [d[0] for d in cursor.description]
    rows = cursor.fetchall()
    kinds = [column_type(declared.get(n.lower()), [r[i] for r in rows]) for i, n in enumerate(names)]
    info = {"bit": b"\x68\x01", "int4": b"\x26\x04", "int8": b"\x26\x08", "float": b"\x6D\x08",
            "nvarchar": b"\xE7\x40\x1F" + COLLATION, "plp": b"\xE7\xFF\xFF" + COLLATION}
    out = struct.pack("<BH", 0x81, len(names))
    for name, kind in zip(names, kinds):
        out += struct.pack("<IH", 0, 1) + info[kind] + b_varchar(name)
    for row in rows:
        out += b"\xD1"
        for value, kind in zip(row, kinds):
            if value is None:
                out += b"\xFF\xFF" if kind == "nvarchar" else b"\xFF" * 8 if kind == "plp" else b"\x00"
            elif kind == "bit":
                out += bytes([1, 1 if int(value) else 0])
            elif kind in ("int4", "int8"):
                out += bytes([4 if kind == "int4" else 8]) + int(value).to_bytes(4 if kind == "int4" else 8, "little", signed=True)
            elif kind == "float":
                out += b"\x08" + struct.pack("<d", float(value))
            else:
                raw = (value if isinstance(value, str) else str(value)).encode("utf-16-le")
                out += struct.pack("<H", len(raw)) + raw if kind == "nvarchar" else struct.pack("<Q", len(raw)) + (struct.pack("<I", len(raw)) + raw if raw else b"") + b"\x00" * 4
    return out + done(0x10, 0xC1, len(rows))


class Session(socketserver.BaseRequestHandler):
    def receive(self):
        kind, payload = None, b""
        while True:
            header = self.read(8)
            if len(header) < 8:
                return None, None
            kind, status, length = struct.unpack(">BBH", header[:4])
            payload += self.read(length - 8)
            if status & 1:
                return kind, payload

    def read(self, n):
        data = b""
        while len(data) < n:
            chunk = self.request.recv(n - len(data))
            if not chunk:
                break
            data += chunk
        return data

    def handle(self):
        db = sqlite3.connect(self.server.database, isolation_level=None, timeout=30)
        try:
            while True:
                kind, payload = self.receive()
                if kind is None:
                    return
                if kind == 0x12:
                    reply = struct.pack(">BHHBHHB", 0, 11, 6, 1, 17, 1, 0xFF) + bytes([15, 0, 0x07, 0xD0, 0, 0]) + b"\x02"
                elif kind == 0x10:
                    env = b"\x07" + bytes([5]) + COLLATION + b"\x00"
                    ack = struct.pack("<B", 1) + bytes([0x74, 0, 0, 4]) + b_varchar("SQL Server stand-in") + bytes([15, 0, 7, 0xD0])
                    reply = struct.pack("<BH", 0xE3, len(env)) + env + struct.pack("<BH", 0xAD, len(ack)) + ack + done()
                elif kind == 0x01:
                    body = Reader(payload, struct.unpack("<I", payload[:4])[0])
                    reply = self.run(db, body.take(len(payload)).decode("utf-16-le"), {})
                elif kind == 0x03:
                    body = Reader(payload, struct.unpack("<I", payload[:4])[0])
                    body.take(2 + 2 + 2)
                    params = []
                    while body.pos < len(payload):
                        params.append(body.param())
                    values = {name.lstrip("@").lower(): value for name, value in params[2:]}
                    reply = self.run(db, params[0][1], values)
                else:
                    reply = done()
                self.request.sendall(packets(0x04, reply))
        finally:
            db.close()

    def run(self, db, sql, values):
        try:
            statement = sql.strip().rstrip(";")
            # T-SQL names are case-insensitive: bind each @Name the statement uses to its value.
            bound = {m.group(1): values.get(m.group(1).lower()) for m in re.finditer(r"@(\w+)", statement)}
            cursor = db.execute(statement, bound)
            if cursor.description:
                return results(cursor, self.declared_types(db, statement))
            return done(0x10, 0xC3, max(cursor.rowcount, 0))
        except Exception as exc:
            return error(str(exc)) + done(0x02)

    @staticmethod
    def declared_types(db, statement):
        """Declared column types of the tables a statement names, by lower-case column name."""
        types = {}
        for (table,) in db.execute("SELECT name FROM sqlite_master WHERE type = 'table'"):
            if table.lower() in statement.lower():
                for column in db.execute('PRAGMA table_info("%s")' % table):
                    types.setdefault(column[1].lower(), column[2])
        return types


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


def main():
    port, database = int(sys.argv[1]), sys.argv[2]
    if not os.path.exists(database) and len(sys.argv) > 3:
        with open(sys.argv[3], encoding="utf-8") as schema:
            sqlite3.connect(database).executescript(schema.read())
    server = Server(("127.0.0.1", port), Session)
    server.database = database
    print("SQL Server stand-in on 127.0.0.1:%d with %s" % (port, database), flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
