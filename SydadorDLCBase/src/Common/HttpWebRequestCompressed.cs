/*
 * Adapts an HttpWebRequest to the WebRequest surface so that the request body leaves
 * gzip-compressed while everything else reaches the wrapped request unchanged. The constructor
 * adds a gzip Content-Encoding header and turns on automatic gzip and deflate decompression of
 * responses. The two methods that hand out the body stream wrap it in a compressing GZipStream.
 * Every other member except ContentLength reads or writes the wrapped request directly, so a
 * setting made here and one made on the wrapped request are the same setting.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Cache;

namespace Sydador.DLC.Base.Common
{
    /// <summary>
    /// Wraps an HttpWebRequest so that its body goes gzip-compressed, with Content-Encoding: gzip.
    /// Whatever the caller sets is passed on to the wrapped request, and its response is
    /// unpacked when the server compresses it.
    /// </summary>
    public class HttpWebRequestCompressed : WebRequest
    {
        /// <summary>
        /// The only state; each override except ContentLength forwards to it.
        /// </summary>
        private readonly HttpWebRequest _request;

        public HttpWebRequestCompressed(HttpWebRequest request)
        {
            _request = request;
            // Set once here, so the header goes out whether the body is taken synchronously or
            // through Begin/End.
            _request.Headers["Content-Encoding"] = "gzip";
            _request.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
        }

        public override Stream GetRequestStream()
        {
            // GZipStream is created without leaveOpen, so closing the returned stream writes the
            // gzip trailer and then closes the wrapped request stream. The body is complete only
            // after that close.
            return new GZipStream(_request.GetRequestStream(), CompressionMode.Compress);
        }

        public override IAsyncResult BeginGetRequestStream(AsyncCallback callback, object state)
        {
            // Begin passes straight through; compression is added in EndGetRequestStream, which
            // wraps the stream the wrapped request hands back.
            return _request.BeginGetRequestStream(callback, state);
        }

        public override Stream EndGetRequestStream(IAsyncResult asyncResult)
        {
            return new GZipStream(_request.EndGetRequestStream(asyncResult), CompressionMode.Compress);
        }

        public override WebResponse GetResponse()
        {
            // The response body comes back already unpacked because of the AutomaticDecompression
            // set in the constructor.
            return _request.GetResponse();
        }

        public override IAsyncResult BeginGetResponse(AsyncCallback callback, object state)
        {
            return _request.BeginGetResponse(callback, state);
        }

        public override WebResponse EndGetResponse(IAsyncResult asyncResult)
        {
            return _request.EndGetResponse(asyncResult);
        }

        public override void Abort()
        {
            _request.Abort();
        }

        public override Uri RequestUri
        {
            get { return _request.RequestUri; }
        }

        public override string Method
        {
            get { return _request.Method; }
            set { _request.Method = value; }
        }

        public override WebHeaderCollection Headers
        {
            get { return _request.Headers; }
            set { _request.Headers = value; }
        }

        /// <summary>
        /// The length of the uncompressed body is not passed on: the wrapped request counts the
        /// compressed one.
        /// </summary>
        public override long ContentLength { get; set; }

        public override string ContentType
        {
            get { return _request.ContentType; }
            set { _request.ContentType = value; }
        }

        public override string ConnectionGroupName
        {
            get { return _request.ConnectionGroupName; }
            set { _request.ConnectionGroupName = value; }
        }

        public override ICredentials Credentials
        {
            get { return _request.Credentials; }
            set { _request.Credentials = value; }
        }

        public override bool UseDefaultCredentials
        {
            get { return _request.UseDefaultCredentials; }
            set { _request.UseDefaultCredentials = value; }
        }

        public override IWebProxy Proxy
        {
            get { return _request.Proxy; }
            set { _request.Proxy = value; }
        }

        public override bool PreAuthenticate
        {
            get { return _request.PreAuthenticate; }
            set { _request.PreAuthenticate = value; }
        }

        /// <summary>
        /// Milliseconds, as HttpWebRequest counts them.
        /// </summary>
        public override int Timeout
        {
            get { return _request.Timeout; }
            set { _request.Timeout = value; }
        }

        public override RequestCachePolicy CachePolicy
        {
            get { return _request.CachePolicy; }
            set { _request.CachePolicy = value; }
        }
    }
}
