// Stand-in for SQL Server: a small server on 127.0.0.1 that speaks just enough of SQL Server's
// wire protocol (TDS) for Mono's System.Data.SqlClient to log in and run stored procedures.
// It does no query work itself: each procedure call goes to MariaDB as CALL name(?, ...) with
// the values as parameters, in the database named at login, and every result set comes back
// with its column names, rows and NULLs; a MariaDB error comes back as a TDS error.
// Settings: TDS_PORT (1433); MYSQL_HOST, MYSQL_PORT, MYSQL_USER, MYSQL_PASSWORD for MariaDB.
'use strict';
const net = require('net');
const mysql = require('mysql2/promise');

const port = Number(process.env.TDS_PORT || 1433);
const mariadb = {
  host: process.env.MYSQL_HOST || '127.0.0.1',
  port: Number(process.env.MYSQL_PORT || 3306),
  user: process.env.MYSQL_USER || 'rs',
  password: process.env.MYSQL_PASSWORD || 'rs',
  dateStrings: true,
  rowsAsArray: true,
};
const COLLATION = Buffer.from([0x09, 0x04, 0xd0, 0x00, 0x34]);

const u8 = (n) => Buffer.from([n]);
const u16 = (n) => { const b = Buffer.alloc(2); b.writeUInt16LE(n); return b; };
const u32 = (n) => { const b = Buffer.alloc(4); b.writeUInt32LE(n >>> 0); return b; };
const u64 = (n) => { const b = Buffer.alloc(8); b.writeBigUInt64LE(BigInt(n)); return b; };
const ucs2 = (s) => Buffer.from(s, 'utf16le');
const bVarchar = (s) => Buffer.concat([u8(s.length), ucs2(s)]);
const usVarchar = (s) => Buffer.concat([u16(s.length), ucs2(s)]);
const token = (type, body) => Buffer.concat([u8(type), u16(body.length), body]);
const done = (type, status, cmd, rows) => Buffer.concat([u8(type), u16(status), u16(cmd), u64(rows)]);

function envChange(type, newValue, oldValue) {
  return token(0xe3, Buffer.concat([u8(type), newValue, oldValue]));
}

function error(message, number) {
  return token(0xaa, Buffer.concat([
    u32(number), u8(1), u8(16), usVarchar(message), bVarchar('standin'), bVarchar(''), u32(1),
  ]));
}

function loginReply(database) {
  return Buffer.concat([
    envChange(1, bVarchar(database), bVarchar('')),
    envChange(7, Buffer.concat([u8(5), COLLATION]), u8(0)),
    token(0xad, Buffer.concat([u8(1), Buffer.from([0x74, 0x00, 0x00, 0x04]), bVarchar('standin'), Buffer.from([1, 0, 0, 0])])),
    envChange(4, bVarchar('4096'), bVarchar('4096')),
    done(0xfd, 0, 0, 0),
  ]);
}

// One result set: every column as NVARCHAR(4000), values as text, NULL as NULL.
function resultSet(fields, rows) {
  const meta = [u8(0x81), u16(fields.length)];
  for (const f of fields) meta.push(u32(0), u16(0x0001), u8(0xe7), u16(8000), COLLATION, bVarchar(f.name));
  const out = [Buffer.concat(meta)];
  for (const row of rows) {
    out.push(u8(0xd1));
    for (const v of row) {
      if (v === null || v === undefined) { out.push(u16(0xffff)); continue; }
      const text = ucs2(Buffer.isBuffer(v) ? v.toString() : String(v));
      out.push(u16(text.length), text);
    }
  }
  out.push(done(0xff, 0x11, 0xc1, rows.length));
  return Buffer.concat(out);
}

// Reads one parameter value of the RPC request; returns [value, next offset].
function readValue(buf, at) {
  const type = buf[at++];
  if (type === 0xe7 || type === 0xa7) {
    const max = buf.readUInt16LE(at);
    at += 7;
    const decode = (b) => (type === 0xe7 ? b.toString('utf16le') : b.toString('latin1'));
    if (max === 0xffff) {
      const total = buf.readBigUInt64LE(at);
      at += 8;
      if (total === 0xffffffffffffffffn) return [null, at];
      const chunks = [];
      for (let len = buf.readUInt32LE(at); len; len = buf.readUInt32LE(at)) {
        chunks.push(buf.subarray(at + 4, at + 4 + len));
        at += 4 + len;
      }
      return [decode(Buffer.concat(chunks)), at + 4];
    }
    const len = buf.readUInt16LE(at);
    at += 2;
    if (len === 0xffff) return [null, at];
    return [decode(buf.subarray(at, at + len)), at + len];
  }
  if (type === 0x26) {
    const len = buf[at + 1];
    at += 2;
    if (len === 0) return [null, at];
    return [len === 8 ? Number(buf.readBigInt64LE(at)) : buf.readIntLE(at, len), at + len];
  }
  throw new Error(`parameter type 0x${type.toString(16)} is not supported by the stand-in`);
}

function parseRpc(buf) {
  let at = buf.readUInt32LE(0);
  const nameLength = buf.readUInt16LE(at);
  at += 2;
  if (nameLength === 0xffff) throw new Error('only stored procedures by name are supported by the stand-in');
  const name = buf.toString('utf16le', at, at + nameLength * 2);
  at += nameLength * 2 + 2;
  const values = [];
  while (at < buf.length) {
    at += 1 + buf[at] * 2 + 1;
    const [value, next] = readValue(buf, at);
    values.push(value);
    at = next;
  }
  return { name, values };
}

const pools = new Map();
async function callProcedure(database, rpc) {
  if (!pools.has(database)) pools.set(database, mysql.createPool({ ...mariadb, database }));
  const sql = `CALL ${mysql.escapeId(rpc.name)}(${rpc.values.map(() => '?').join(', ')})`;
  const [results, fields] = await pools.get(database).execute(sql, rpc.values);
  const sets = [];
  (Array.isArray(results) ? results : []).forEach((rows, i) => {
    if (Array.isArray(rows)) sets.push(resultSet(fields[i], rows));
  });
  return Buffer.concat([...sets, u8(0x79), u32(0), done(0xfe, 0, 0xe0, 0)]);
}

function send(socket, payload) {
  const size = 4096 - 8;
  for (let at = 0, id = 1; ; at += size, id++) {
    const part = payload.subarray(at, at + size);
    const last = at + size >= payload.length;
    const header = Buffer.from([0x04, last ? 1 : 0, 0, 0, 0, 0, id & 0xff, 0]);
    header.writeUInt16BE(part.length + 8, 2);
    socket.write(Buffer.concat([header, part]));
    if (last) return;
  }
}

async function handle(socket, state, type, msg) {
  if (type === 0x12) {
    // PRELOGIN: VERSION and ENCRYPTION (not supported), so LOGIN7 comes in clear.
    send(socket, Buffer.from([0x00, 0, 11, 0, 6, 0x01, 0, 17, 0, 1, 0xff, 16, 0, 0, 0, 0, 0, 0x02]));
  } else if (type === 0x10) {
    const at = msg.readUInt16LE(68);
    state.database = msg.toString('utf16le', at, at + msg.readUInt16LE(70) * 2);
    send(socket, loginReply(state.database));
  } else if (type === 0x03) {
    try {
      send(socket, await callProcedure(state.database, parseRpc(msg)));
    } catch (e) {
      send(socket, Buffer.concat([error(e.message, e.errno || 50000), done(0xfe, 0x02, 0xe0, 0)]));
    }
  } else if (type === 0x06) {
    send(socket, done(0xfd, 0x20, 0, 0));
  } else {
    send(socket, Buffer.concat([error('the stand-in runs stored procedures only', 50000), done(0xfd, 0x02, 0, 0)]));
  }
}

net.createServer((socket) => {
  const state = { database: '' };
  let pending = Buffer.alloc(0);
  let parts = [];
  let queue = Promise.resolve();
  socket.on('error', () => socket.destroy());
  socket.on('data', (data) => {
    pending = Buffer.concat([pending, data]);
    while (pending.length >= 8 && pending.length >= pending.readUInt16BE(2)) {
      const length = pending.readUInt16BE(2);
      const type = pending[0];
      const last = pending[1] & 0x01;
      parts.push(pending.subarray(8, length));
      pending = pending.subarray(length);
      if (last) {
        const msg = Buffer.concat(parts);
        parts = [];
        queue = queue.then(() => handle(socket, state, type, msg));
      }
    }
  });
}).listen(port, '127.0.0.1', () => console.log(`SQL Server stand-in on 127.0.0.1:${port}`));
