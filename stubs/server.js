// Stand-in for the hosts these machines lack, started by stubs/start:
// - the ubnt device on UBNT_IP: SSH on port 22 (user ubnt, password ubnt) running each command with sh over
//   the device's files in stubs/device/, and its web admin on port 80 (stubs/device/www/);
// - the TORBETOR mesh node: HTTP on 127.0.0.1:8080 serving stubs/meshnode/;
// - the download site downloads.torbetor.org: HTTP on 127.0.0.1:80 serving stubs/downloads/.
const fs = require('fs'), http = require('http'), path = require('path'), crypto = require('crypto');
const { execFile } = require('child_process');
const { Server } = require('ssh2');
const device = path.join(__dirname, 'device');

function serve(root, host, port) {
  http.createServer((req, res) => {
    let file = path.join(root, path.normalize(decodeURIComponent(req.url.split('?')[0])));
    if (file.endsWith(path.sep)) file += 'index.html';
    fs.readFile(file, (err, data) => {
      res.writeHead(err ? 404 : 200);
      res.end(err ? 'not found' : data);
    });
  }).listen(port, host);
}

serve(path.join(device, 'www'), process.env.UBNT_IP, 80);
serve(path.join(__dirname, 'meshnode'), '127.0.0.1', 8080);
serve(path.join(__dirname, 'downloads'), '127.0.0.1', 80);

const hostKey = crypto.generateKeyPairSync('rsa', {
  modulusLength: 2048,
  publicKeyEncoding: { type: 'spki', format: 'pem' },
  privateKeyEncoding: { type: 'pkcs1', format: 'pem' },
}).privateKey;

new Server({ hostKeys: [hostKey] }, (client) => {
  client.on('error', () => {});
  client.on('authentication', (ctx) => {
    if (ctx.method === 'password' && ctx.username === 'ubnt' && ctx.password === 'ubnt') ctx.accept();
    else ctx.reject(['password']);
  });
  client.on('ready', () => client.on('session', (acceptSession) => {
    acceptSession().on('exec', (accept, reject, info) => {
      const stream = accept();
      // an absolute path in the command is a path on the device: take it under stubs/device/
      const cmd = info.command.replace(/(^|[\s|;&<>=(`])\//g, `$1${device}/`);
      execFile('sh', ['-c', cmd], { cwd: device }, (err, stdout, stderr) => {
        stream.write(stdout);
        stream.stderr.write(stderr);
        stream.exit(err ? (typeof err.code === 'number' ? err.code : 1) : 0);
        stream.end();
      });
    });
  }));
}).listen(22, process.env.UBNT_IP);
