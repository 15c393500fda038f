/*
 * Adapts an S3 GetObjectResponse to a Stream, so callers of GetFileStream can read the object body
 * while the response stays owned by the stream. Every member forwards to the response's
 * ResponseStream, and disposing the wrapper disposes the whole response.
 */
using System.IO;

using Amazon.S3.Model;

namespace DotNetNuke.Professional.FolderProviders.AmazonS3FolderProvider
{
    public class AmazonStream : Stream
    {
        readonly GetObjectResponse _response;

        /// <summary>
        /// Set on the first Dispose, so repeated Dispose calls dispose the response at most once.
        /// </summary>
        bool _disposed;

        public AmazonStream(GetObjectResponse response)
        {
            _response = response;
        }

        public override void Flush()
        {
            _response.ResponseStream.Flush();
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            return _response.ResponseStream.Seek(offset, origin);
        }

        public override void SetLength(long value)
        {
            _response.ResponseStream.SetLength(value);
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            return _response.ResponseStream.Read(buffer, offset, count);
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            _response.ResponseStream.Write(buffer, offset, count);
        }

        public override bool CanRead
        {
            get { return _response.ResponseStream.CanRead; }
        }

        public override bool CanSeek
        {
            get { return _response.ResponseStream.CanSeek; }
        }

        public override bool CanWrite
        {
            get { return _response.ResponseStream.CanWrite; }
        }

        public override long Length
        {
            get { return _response.ResponseStream.Length; }
        }

        public override long Position
        {
            get
            {
                return _response.ResponseStream.Position;
            }
            set
            {
                _response.ResponseStream.Position = value;
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                // The response is disposed only on explicit disposal, not on the finalizer path,
                // while base Stream disposal runs in both cases.
                if (disposing)
                {
                    if (_response != null)
                    {
                        _response.Dispose();
                    }
                }
                _disposed = true;
            }

            base.Dispose(disposing);
        }
    }
}
