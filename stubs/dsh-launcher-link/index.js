// Stand-in for the dsh harness plugin "dsh-launcher-link" (the harness and its plugin can't be had here). It speaks the
// instance side of the launcher link that ModLauncherLink.vb serves: it connects to DSH_LAUNCHER_URL over WebSocket
// (subprotocol dsh.launcher.v1, "Authorization: Bearer DSH_LAUNCHER_TOKEN"), sends hello for DSH_INSTANCE_ID, waits for
// welcome, answers the launcher's ping with pong, answers the request "ping" and replies METHOD_NOT_FOUND to any other
// method. No npm dependencies: the WebSocket client is a minimal one over net.
'use strict';
const net = require('net');
const crypto = require('crypto');

const Protocol = 'dsh.launcher.v1';
const Methods = { ping: async () => ({ time: Date.now() }) };

function connect(options) {
    const url = new URL(options.url);
    if (url.protocol !== 'ws:') throw new Error('launcher url must be ws://');
    const connectionId = crypto.randomUUID();
    const key = crypto.randomBytes(16).toString('base64');
    const socket = net.connect(Number(url.port) || 80, url.hostname);
    const link = { connectionId, socket, welcomed: false, onclose: null, onwelcome: null };
    let buffer = Buffer.alloc(0), upgraded = false, message = [], closed = false;

    function frame(opcode, payload) {
        // Client frames are masked (RFC 6455), FIN set.
        const mask = crypto.randomBytes(4), length = payload.length;
        const head = length < 126 ? Buffer.from([0x80 | opcode, 0x80 | length])
            : length < 65536 ? Buffer.from([0x80 | opcode, 0x80 | 126, length >> 8, length & 255])
            : Buffer.concat([Buffer.from([0x80 | opcode, 0x80 | 127]), (() => { const b = Buffer.alloc(8); b.writeBigUInt64BE(BigInt(length)); return b; })()]);
        const body = Buffer.alloc(length);
        for (let i = 0; i < length; i++) body[i] = payload[i] ^ mask[i % 4];
        socket.write(Buffer.concat([head, mask, body]));
    }
    link.send = (object) => frame(1, Buffer.from(JSON.stringify(object), 'utf8'));
    link.close = () => { if (!closed) { frame(8, Buffer.from([0x03, 0xe8])); socket.end(); } };
    link.emit = (event, data) => link.send({ v: 1, type: 'event', instanceId: options.instanceId, connectionId, event, data });

    async function handle(m) {
        if (m.v !== 1) return;
        if (m.type === 'welcome') {
            link.welcomed = m.instanceId === options.instanceId && m.connectionId === connectionId;
            if (link.onwelcome) link.onwelcome(m);
        } else if (m.type === 'ping') {
            link.send({ v: 1, type: 'pong', id: m.id });
        } else if (m.type === 'request') {
            const method = Object.prototype.hasOwnProperty.call(Methods, m.method) ? Methods[m.method] : null;
            if (!method) return link.send({ v: 1, type: 'response', id: m.id, ok: false, error: { code: 'METHOD_NOT_FOUND' } });
            try {
                link.send({ v: 1, type: 'response', id: m.id, ok: true, result: await method(m.params) });
            } catch (error) {
                link.send({ v: 1, type: 'response', id: m.id, ok: false, error: { code: 'INTERNAL_ERROR', message: String(error && error.message || error) } });
            }
        }
        // "cancel" needs nothing: every request is answered at once.
    }

    function readFrames() {
        while (buffer.length >= 2) {
            const fin = (buffer[0] & 0x80) !== 0, opcode = buffer[0] & 15;
            let length = buffer[1] & 127, offset = 2;
            if (length === 126) { if (buffer.length < 4) return; length = buffer.readUInt16BE(2); offset = 4; }
            else if (length === 127) { if (buffer.length < 10) return; length = Number(buffer.readBigUInt64BE(2)); offset = 10; }
            const masked = (buffer[1] & 0x80) !== 0;
            const start = offset + (masked ? 4 : 0);
            if (buffer.length < start + length) return;
            const payload = Buffer.from(buffer.subarray(start, start + length));
            if (masked) for (let i = 0; i < length; i++) payload[i] ^= buffer[offset + (i % 4)];
            buffer = buffer.subarray(start + length);
            if (opcode === 8) { link.closeCode = length >= 2 ? payload.readUInt16BE(0) : 1005; socket.end(); return; }
            if (opcode === 9) { frame(10, payload); continue; }
            if (opcode === 10) continue;
            message.push(payload);
            if (fin) {
                const text = Buffer.concat(message).toString('utf8');
                message = [];
                let parsed;
                try { parsed = JSON.parse(text); } catch { continue; }
                handle(parsed);
            }
        }
    }

    socket.on('connect', () => {
        socket.setNoDelay(true);
        socket.write([
            `GET ${url.pathname} HTTP/1.1`,
            `Host: ${url.host}`,
            'Upgrade: websocket',
            'Connection: Upgrade',
            `Sec-WebSocket-Key: ${key}`,
            'Sec-WebSocket-Version: 13',
            `Sec-WebSocket-Protocol: ${Protocol}`,
            `Authorization: Bearer ${options.token}`,
            '', ''].join('\r\n'));
    });
    socket.on('data', (chunk) => {
        buffer = Buffer.concat([buffer, chunk]);
        if (!upgraded) {
            const end = buffer.indexOf('\r\n\r\n');
            if (end < 0) return;
            const lines = buffer.subarray(0, end).toString('latin1').split('\r\n');
            buffer = buffer.subarray(end + 4);
            const headers = {};
            for (const line of lines.slice(1)) {
                const at = line.indexOf(':');
                if (at > 0) headers[line.slice(0, at).trim().toLowerCase()] = line.slice(at + 1).trim();
            }
            const accept = crypto.createHash('sha1').update(key + '258EAFA5-E914-47DA-95CA-C5AB0DC85B11').digest('base64');
            if (!/^HTTP\/1\.1 101 /.test(lines[0]) || headers['sec-websocket-accept'] !== accept || headers['sec-websocket-protocol'] !== Protocol) {
                link.status = lines[0];
                socket.destroy();
                return;
            }
            upgraded = true;
            link.send({
                v: 1, type: 'hello', connectionId,
                instance: { instanceId: options.instanceId, label: options.label || '', profile: options.profile || '', methods: Object.keys(Methods) }
            });
        }
        readFrames();
    });
    socket.on('error', (error) => { link.error = error; });
    socket.on('close', () => { closed = true; if (link.onclose) link.onclose(link); });
    return link;
}

// Run by the harness (or directly with node): connect with what the launcher put in the environment and reconnect
// when the link drops, so an instance comes back after the launcher restarts.
function start(env = process.env) {
    if (!env.DSH_LAUNCHER_URL || !env.DSH_LAUNCHER_TOKEN || !env.DSH_INSTANCE_ID) return null;
    const options = { url: env.DSH_LAUNCHER_URL, token: env.DSH_LAUNCHER_TOKEN, instanceId: env.DSH_INSTANCE_ID, label: env.DSH_INSTANCE_LABEL, profile: env.DSH_INSTANCE_PROFILE };
    const state = { link: null, stopped: false };
    const open = () => {
        state.link = connect(options);
        state.link.onwelcome = () => console.log(`dsh-launcher-link: connected as ${options.instanceId}`);
        state.link.onclose = () => { if (!state.stopped) setTimeout(open, 2000); };
    };
    open();
    state.stop = () => { state.stopped = true; state.link.close(); };
    return state;
}

module.exports = { connect, start, Protocol };
if (require.main === module) {
    if (!start()) {
        console.error('dsh-launcher-link: DSH_LAUNCHER_URL, DSH_LAUNCHER_TOKEN and DSH_INSTANCE_ID are not set');
        process.exitCode = 1;
    }
}
