// Stands in for the LLM gateway behind LLAMA_GATEWAY: OpenAI-style chat completions, streamed as
// server-sent events. It answers from the request: every offered tool that the last user (or tool)
// message names is called with the key=value arguments written there; after tool results it answers
// from them; otherwise it answers the question it got. Requests are served one at a time, and a
// waiting request is told its queue position.
// Start: node server.js [port]   (0 or none = a free port; prints "listening http://127.0.0.1:<port>")
// LLM_GATEWAY_KEY set: requests must carry "Authorization: Bearer <key>".
'use strict';
const http = require('http');

let queue = Promise.resolve();
let waiting = 0;

function send(res, obj) { res.write('data: ' + JSON.stringify(obj) + '\n\n'); }
function fail(res, code, message) {
  res.writeHead(code, { 'Content-Type': 'application/json' });
  res.end(JSON.stringify({ error: { message } }));
}
function text(c) { return typeof c === 'string' ? c : (c == null ? '' : JSON.stringify(c)); }

function toolsNamedIn(body, said) {
  const calls = [];
  for (const t of body.tools || []) {
    const fn = t.function || {};
    const name = fn.name || '';
    const esc = name.replace(/[-]/g, '\\-');
    if (!name || !new RegExp('(^|[^A-Za-z0-9_-])' + esc + '($|[^A-Za-z0-9_-])').test(said)) continue;
    const props = (fn.parameters && fn.parameters.properties) || {};
    const args = {};
    for (const m of said.matchAll(/([A-Za-z_][\w.-]*)=(?:"([^"]*)"|(\S+))/g))
      if (Object.prototype.hasOwnProperty.call(props, m[1])) args[m[1]] = m[2] !== undefined ? m[2] : m[3];
    calls.push({ name, args });
  }
  return calls;
}

function answer(body, res) {
  const msgs = body.messages || [];
  const last = msgs[msgs.length - 1] || {};
  let calls = [], reply;
  if (last.role === 'tool') {
    // the tool results of the last round, named by the assistant message that asked for them
    let i = msgs.length - 1;
    while (i >= 0 && msgs[i].role === 'tool') i--;
    const asked = {};
    for (const c of (msgs[i] && msgs[i].tool_calls) || []) asked[c.id] = c.function && c.function.name;
    const results = msgs.slice(i + 1);
    const said = results.map(m => text(m.content)).join('\n');
    calls = toolsNamedIn(body, said);
    reply = results.map(m => (asked[m.tool_call_id] || 'the tool') + ' returned: ' + text(m.content)).join('\n');
  } else {
    const said = text(last.content);
    calls = toolsNamedIn(body, said);
    const n = msgs.filter(m => m.role === 'user').length;
    reply = 'You asked: "' + said + '" (question ' + n + ' of this chat, ' + (body.tools || []).length + ' tools offered)';
  }
  const id = 'chatcmpl-' + Date.now();
  if (calls.length) {
    calls.forEach((c, index) => {
      const args = JSON.stringify(c.args), half = Math.floor(args.length / 2);
      const callId = 'call_' + Date.now() + '_' + index;
      send(res, { id, choices: [{ index: 0, delta: { tool_calls: [{ index, id: callId, type: 'function', function: { name: c.name, arguments: args.slice(0, half) } }] } }] });
      send(res, { id, choices: [{ index: 0, delta: { tool_calls: [{ index, function: { arguments: args.slice(half) } }] } }] });
    });
    send(res, { id, choices: [{ index: 0, delta: {}, finish_reason: 'tool_calls' }] });
  } else {
    for (const piece of reply.match(/\S+\s*|\s+/g) || [])
      send(res, { id, choices: [{ index: 0, delta: { content: piece } }] });
    send(res, { id, choices: [{ index: 0, delta: {}, finish_reason: 'stop' }] });
  }
  res.end('data: [DONE]\n\n');
}

const server = http.createServer((req, res) => {
  let raw = '';
  req.on('data', d => { raw += d; });
  req.on('end', () => {
    if (req.method !== 'POST' || !req.url.replace(/\/+$/, '').endsWith('/v1/chat/completions'))
      return fail(res, 404, 'unknown endpoint ' + req.method + ' ' + req.url);
    const key = process.env.LLM_GATEWAY_KEY;
    if (key && req.headers.authorization !== 'Bearer ' + key) return fail(res, 401, 'invalid API key');
    let body;
    try { body = JSON.parse(raw); } catch (e) { return fail(res, 400, 'request body is not valid JSON: ' + e.message); }
    if (!Array.isArray(body.messages) || !body.messages.length) return fail(res, 400, 'messages is missing');
    res.writeHead(200, { 'Content-Type': 'text/event-stream', 'Cache-Control': 'no-cache' });
    send(res, { status: 'queued', queue_position: waiting });
    waiting++;
    queue = queue.then(() => {
      waiting--;
      send(res, { status: 'running', queue_position: 0 });
      answer(body, res);
    }).catch(e => res.end('data: ' + JSON.stringify({ error: { message: String(e) } }) + '\n\n'));
  });
});
server.listen(Number(process.argv[2] || process.env.LLM_GATEWAY_PORT || 0), '127.0.0.1', () => {
  console.log('listening http://127.0.0.1:' + server.address().port);
});
