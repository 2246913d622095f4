// Stand-in for the SAP Gateway OData server. SAP CAP (@sap/cds) serves srv/service.cds as OData V4 under
// /sap/opu/odata4/... and, through the OData V2 adapter, as V2 under /sap/opu/odata/...; this file adds the
// Gateway pieces the package lacks: X-CSRF-Token fetch and check, method tunneling with X-HTTP-Method for V4,
// and the sap-message header for V4. Listens on 127.0.0.1, port from ODATA_SERVER or PORT (default 4004).
process.chdir(__dirname)
const cds = require('@sap/cds')
const express = require('express')
const http = require('http')
const crypto = require('crypto')

const HOST = '127.0.0.1'
const PORT = Number(process.env.ODATA_SERVER?.match(/:(\d+)/)?.[1] || process.env.PORT || 4004)
const SESSION_COOKIE = 'SAP_SESSIONID_GW1_100'
const tokens = new Map() // session id -> CSRF token
const SEVERITY = { 1: 'success', 2: 'info', 3: 'warning', 4: 'error' }
const secret = crypto.randomBytes(32)
const ticketOf = user => user + '!' + crypto.createHmac('sha256', secret).update(user).digest('base64url')

function gateway(req, res, next) {
  if (!req.path.startsWith('/sap/opu/')) return next()
  // Requests the V2 adapter forwards to the V4 service were checked when they came in
  if (req.headers['x-cds-odata-version'] === 'v2') return next()
  // The ICF layer takes sap-client and sap-language off the URL; the language goes on as Accept-Language
  const [path, query] = req.url.split('?')
  if (query) {
    const params = query.split('&').filter(p => {
      const lang = /^sap-language=(.+)/i.exec(p)?.[1]
      if (lang) req.headers['accept-language'] = decodeURIComponent(lang)
      return !/^sap-(client|language)=/i.test(p)
    })
    req.url = req.originalUrl = path + (params.length ? '?' + params.join('&') : '')
  }
  // A logon ticket (MYSAPSSO2 cookie, issued below) stands for its user's name and password
  const users = cds.env.requires.auth.users
  const ticket = /(?:^|;\s*)MYSAPSSO2=([^;]+)/.exec(req.headers.cookie || '')?.[1] || ''
  const ticketUser = ticket.split('!')[0]
  if (ticket === ticketOf(ticketUser) && users[ticketUser] && !req.headers.authorization)
    req.headers.authorization = 'Basic ' + Buffer.from(ticketUser + ':' + users[ticketUser].password).toString('base64')
  // The ICF root node, where a logon goes, requires a user and issues a ticket; the services also serve anonymous calls
  if (/^\/sap\/opu\/odata4?\/?$/.test(path)) {
    const [user, password] = Buffer.from((req.headers.authorization || '').replace(/^Basic /, ''), 'base64').toString().split(':')
    if (users[user]?.password !== password || !user)
      return res.status(401).set('WWW-Authenticate', 'Basic realm="SAP NetWeaver Application Server"').send()
    res.cookie('MYSAPSSO2', ticketOf(user), { path: '/', httpOnly: true })
  }
  const session = /(?:^|;\s*)SAP_SESSIONID_GW1_100=([^;]+)/.exec(req.headers.cookie || '')?.[1]
  const token = req.headers['x-csrf-token'] || ''
  if (req.method === 'GET' || req.method === 'HEAD') {
    if (token.toLowerCase() === 'fetch') {
      let id = session
      if (!id || !tokens.has(id)) {
        id = crypto.randomBytes(16).toString('hex')
        tokens.set(id, crypto.randomBytes(18).toString('base64'))
        res.cookie(SESSION_COOKIE, id, { path: '/', httpOnly: true })
      }
      res.set('X-CSRF-Token', tokens.get(id))
    }
  } else if (!session || !tokens.has(session) || tokens.get(session) !== token) {
    return res.status(403).set('X-CSRF-Token', 'Required').type('text/plain').send('CSRF token validation failed')
  }
  if (req.path.startsWith('/sap/opu/odata4/')) {
    const tunneled = req.headers['x-http-method']
    if (req.method === 'POST' && tunneled) req.method = tunneled.toUpperCase()
    // V4 replies carry CAP's sap-messages list; the client reads SAP's single sap-message header
    const writeHead = res.writeHead
    res.writeHead = function (...args) {
      const list = res.getHeader('sap-messages')
      if (list) {
        const [root, ...details] = JSON.parse(list).map(m => {
          const { numericSeverity, ...rest } = m
          return { ...rest, severity: SEVERITY[numericSeverity] || 'error' }
        })
        if (root) res.setHeader('sap-message', JSON.stringify({ ...root, details }).replace(/[\u007f-\uffff]/g, c => '\\u' + c.charCodeAt(0).toString(16).padStart(4, '0')))
      }
      return writeHead.apply(this, args)
    }
  } else if (req.path.startsWith('/sap/opu/odata/')) {
    // A V2 function import called with POST has its parameters in the URL and no body; the adapter
    // takes them over only for a JSON request
    if (req.method === 'POST' && !req.headers['content-type']) req.headers['content-type'] = 'application/json'
    // V2 JSON dates as the Gateway writes them: "\/Date(ms)\/"
    const write = res.write
    res.write = function (chunk, ...args) {
      if (typeof chunk === 'string' && chunk.includes('"/Date(')) {
        chunk = chunk.replace(/"\/Date\((-?\d+(?:[+-]\d{4})?)\)\/"/g, '"\\/Date($1)\\/"')
        if (!res.headersSent && res.getHeader('content-length')) res.setHeader('content-length', Buffer.byteLength(chunk))
      }
      return write.call(this, chunk, ...args)
    }
  }
  next()
}

async function main() {
  await cds.plugins
  const app = express()
  app.use(gateway)
  app.listen = port => http.createServer(app).listen(port, HOST)
  const server = await cds.server({ app, in_memory: true, port: PORT })
  // The root node lists the services; any other unknown path gets the Gateway's error
  app.use('/sap/opu/', (req, res) => /^\/odata4?\/?$/.test(req.path)
    ? res.json({ d: { results: Object.values(cds.services).flatMap(s => s.endpoints || []).filter(e => e.path.startsWith(req.baseUrl + req.path.replace(/\/?$/, '/'))) } })
    : res.status(404).json({
      error: { code: '/IWFND/MED/170', message: { lang: 'en', value: `No service found for ${req.originalUrl.split('?')[0]}` } }
    }))
  server.once('listening', () => cds.emit('listening', { server, url: `http://${HOST}:${PORT}` }))
  server.once('listening', () => console.log(`[gateway] - listening on http://${HOST}:${PORT}`))
}

main().catch(e => { console.error(e); process.exit(1) })
