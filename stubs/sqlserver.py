"""Stand-in for Microsoft SQL Server: a small TDS server on 127.0.0.1:PORT for System.Data.SqlClient, keeping
each database in FOLDER/<database>.db (SQLite). It translates the statements that Excel_SQL_Converter sends,
takes SqlBulkCopy's nvarchar rows, and hands other SQL to SQLite. Start: python3 stubs/sqlserver.py PORT FOLDER"""
import os, re, socketserver, sqlite3, struct, sys

NAME = r"\[((?:[^\]]|\]\])*)\]"

def quote(name, mark='"'):
    return mark + name.replace(mark, mark * 2) + mark

def unbracket(text):
    return re.search(NAME + '$', text.replace("''", "'")).group(1).replace(']]', ']')

def done(status, count=0):
    return struct.pack('<BHHQ', 0xFD, status, 0, count)

def result(columns, rows, status=0x10):
    """COLMETADATA, a ROW per row and a DONE; columns are (name, is_int) pairs."""
    out = struct.pack('<BH', 0x81, len(columns))
    for name, is_int in columns:
        kind = b'\x26\x04' if is_int else b'\xe7\x40\x1f\x09\x04\xd0\x00\x34'
        out += struct.pack('<IH', 0, 1) + kind + bytes([len(name)]) + name.encode('utf-16-le')
    for row in rows:
        out += b'\xd1'
        for value, (_, is_int) in zip(row, columns):
            if value is None:
                out += b'\x00' if is_int else b'\xff\xff'
            elif is_int:
                out += b'\x04' + struct.pack('<i', value)
            else:
                text = str(value).encode('utf-16-le')
                out += struct.pack('<H', len(text)) + text
    return out + done(status, len(rows))

class Handler(socketserver.StreamRequestHandler):
    def send(self, payload):
        chunks = [payload[i:i + 4088] for i in range(0, len(payload), 4088)]
        for i, chunk in enumerate(chunks):
            last = i == len(chunks) - 1
            self.wfile.write(struct.pack('>BBHHBB', 4, last, len(chunk) + 8, 0, (i + 1) % 256, 0) + chunk)

    def handle(self):
        while True:
            data, status = b'', 0
            while not status & 1:
                head = self.rfile.read(8)
                if len(head) < 8:
                    return
                kind, status, size = struct.unpack('>BBH4x', head)
                data += self.rfile.read(size - 8)
            if kind == 0x12:
                self.send(b'\x01\x00\x06\x00\x01\xff\x02')
            elif kind == 0x10:
                offset, count = struct.unpack('<HH', data[68:72])
                database = data[offset:offset + 2 * count].decode('utf-16-le')
                self.db = sqlite3.connect(os.path.join(sys.argv[2], database + '.db'))
                ack = b'\x01\x74\x00\x00\x04\x09' + 'sqlserver'.encode('utf-16-le') + b'\x01\x00\x00\x00'
                self.send(struct.pack('<BH', 0xAD, len(ack)) + ack + done(0))
            elif kind == 0x06:
                self.send(done(0x20))
            else:
                self.answer(kind, data)

    def answer(self, kind, data):
        try:
            self.send(self.batch(data) if kind == 1 else self.bulk(data))
            self.db.commit()
        except Exception as error:
            self.db.rollback()
            text = str(error).encode('utf-16-le')
            body = struct.pack('<iBBH', 50000, 1, 16, len(text) // 2) + text + struct.pack('<BBi', 0, 0, 0)
            self.send(struct.pack('<BH', 0xAA, len(body)) + body + done(2))

    def batch(self, data):
        sql = data[struct.unpack('<I', data[:4])[0]:].decode('utf-16-le')
        match = re.search(r"sp_tablecollations_100 N'(.*)'", sql)
        if match:  # SqlBulkCopy asks for the table's columns before it sends rows
            self.table = unbracket(match.group(1))
            info = self.db.execute('PRAGMA table_info(%s)' % quote(self.table)).fetchall()
            columns = [(column[1], 'INT' in column[2].upper()) for column in info]
            collations = [(str(column[0]), column[1], None, None) for column in info]
            return (result([('', True)], [(0,)], 0x11) + result(columns, [], 0x11)
                    + result([(name, False) for name in 'abcd'], collations))
        if re.match(r'\s*insert bulk ', sql, re.I):
            return done(0)
        sql = re.sub(r"FROM sys\.objects WHERE object_id = OBJECT_ID\(N'((?:[^']|'')*)'\) AND type in \(N'U'\)",
                     lambda m: "FROM sqlite_master WHERE type='table' AND name=" + quote(unbracket(m.group(1)), "'"),
                     sql, flags=re.I)
        sql = re.sub(r'int\s+identity\s*\(\s*1\s*,\s*1\s*\)', 'INTEGER PRIMARY KEY AUTOINCREMENT', sql, flags=re.I)
        sql = re.sub(r"('(?:[^']|'')*')|(?:\[dbo\]\.)?" + NAME,
                     lambda m: m.group(1) or quote(m.group(2).replace(']]', ']')), sql)
        match = re.match(r"\s*IF\s+EXISTS\s*\((.*?name='(?:[^']|'')*')\)\s*(.*)", sql, re.I | re.S)
        if match:
            if not self.db.execute(match.group(1)).fetchone():
                return done(0)
            sql = match.group(2)
        cursor = self.db.execute(sql)
        if not cursor.description:
            return done(0x10, cursor.rowcount) if cursor.rowcount >= 0 else done(0)
        rows = cursor.fetchall()
        return result([(column[0], all(isinstance(row[i], int) for row in rows if row[i] is not None))
                       for i, column in enumerate(cursor.description)], rows)

    def bulk(self, data):
        """BULK LOAD: COLMETADATA of nvarchar columns, then ROWs, then DONE."""
        names, position = [], 3
        for _ in range(struct.unpack('<H', data[1:3])[0]):
            size = data[position + 14]
            names.append(data[position + 15:position + 15 + 2 * size].decode('utf-16-le'))
            position += 15 + 2 * size
        rows = []
        while data[position] == 0xD1:
            position, row = position + 1, []
            for _ in names:
                size, position = struct.unpack('<H', data[position:position + 2])[0], position + 2
                if size == 0xFFFF:
                    row.append(None)
                else:
                    row.append(data[position:position + size].decode('utf-16-le'))
                    position += size
            rows.append(row)
        self.db.executemany('INSERT INTO %s (%s) VALUES (%s)' % (
            quote(self.table), ','.join(map(quote, names)), ','.join('?' * len(names))), rows)
        return done(0x10, len(rows))

socketserver.ThreadingTCPServer.allow_reuse_address = socketserver.ThreadingTCPServer.daemon_threads = True
server = socketserver.ThreadingTCPServer(('127.0.0.1', int(sys.argv[1])), Handler)
print('listening', flush=True)
server.serve_forever()
