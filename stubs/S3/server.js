// Stand-in for the S3 service (017): the npm package s3rver on 127.0.0.1 with the bucket "dnn-files",
// run as: node server.js DIRECTORY PORT.
// Idle connections stay open until the client closes them: the S3 client (AWSSDK under Mono) keeps an idle
// connection for 50 s and sends its next request on it, and a request that meets the server's close of that
// connection is reset, which Mono reports as WebException status UnknownError (the SDK does not retry it).
const S3rver = require('s3rver');

const [directory, port] = process.argv.slice(2);
const s3rver = new S3rver({ address: '127.0.0.1', port: Number(port), directory, silent: true, configureBuckets: [{ name: 'dnn-files' }] });
s3rver.run().then(() => {
  s3rver.httpServer.keepAliveTimeout = 0;
  console.log('S3rver listening on 127.0.0.1:' + port);
});
