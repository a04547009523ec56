// Stand-in for the insurer's referral web service: answers GET <REF_PATH>/<number> on
// 127.0.0.1:REF_PORT (defaults /rujukan and 8088). It checks X-cons-id, X-timestamp and
// X-signature (Base64 of HMAC-SHA256 over "consid&timestamp" keyed by the secret key) and
// user_key against referral/consumers.json, and looks the number up in referral/rujukan.json;
// both files are read on each request. A request with user_key gets the newer reply, whose
// response is AES-256-CBC over lz-string's compressToEncodedURIComponent of the JSON; one
// without it gets the response as a plain object.
'use strict';
const http = require('http');
const crypto = require('crypto');
const fs = require('fs');
const path = require('path');
const LZString = require('lz-string');

const port = Number(process.env.REF_PORT || 8088);
const basePath = process.env.REF_PATH || '/rujukan';
const load = (file) => JSON.parse(fs.readFileSync(path.join(__dirname, 'referral', file), 'utf8'));

function answer(req) {
  const consId = req.headers['x-cons-id'] || '';
  const stamp = req.headers['x-timestamp'] || '';
  const userKey = req.headers['user_key'];
  const consumer = load('consumers.json').find((c) => c.consId === consId);
  if (!consumer) return ['401', `Cons ID ${consId} tidak terdaftar`, null];
  const signature = crypto.createHmac('sha256', consumer.secretKey).update(`${consId}&${stamp}`).digest('base64');
  if (req.headers['x-signature'] !== signature) return ['401', `Signature tidak valid untuk timestamp ${stamp}`, null];
  if (userKey !== undefined && userKey !== consumer.userKey) return ['401', 'user_key tidak valid', null];

  const number = decodeURIComponent(req.url.slice(basePath.length + 1));
  const rujukan = load('rujukan.json')[number];
  if (!rujukan) return ['201', `Data rujukan ${number} tidak ditemukan`, null];
  const body = { rujukan };
  if (userKey === undefined) return ['200', 'OK', body];
  const hash = crypto.createHash('sha256').update(consId + consumer.secretKey + stamp, 'utf8').digest();
  const cipher = crypto.createCipheriv('aes-256-cbc', hash, hash.subarray(0, 16));
  const plain = LZString.compressToEncodedURIComponent(JSON.stringify(body));
  return ['200', 'OK', Buffer.concat([cipher.update(plain, 'utf8'), cipher.final()]).toString('base64')];
}

http.createServer((req, res) => {
  if (req.method !== 'GET' || !req.url.startsWith(`${basePath}/`)) {
    res.writeHead(404).end();
    return;
  }
  const [code, message, response] = answer(req);
  res.writeHead(200, { 'Content-Type': 'application/json' });
  res.end(JSON.stringify({ metaData: { code, message }, response }));
}).listen(port, '127.0.0.1', () => console.log(`referral service stand-in on 127.0.0.1:${port}`));
