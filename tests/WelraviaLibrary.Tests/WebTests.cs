/*
 * Drives the ASP.NET helpers without a web server: CTestWorkerRequest feeds headers, method and
 * client address into an HttpContext and collects the status, headers and body the response
 * writes. Tests set HttpContext.Current where the helper reads it and clear it afterwards. The
 * download tests use a 20-byte sample file, which is why the expected Content-Range values end at
 * byte 19 of 20.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Hosting;
using Welravia.Library.Utils;
using Xunit;

namespace WelraviaLibrary.Tests
{
    /// <summary>
    /// A request of the test's own: its headers and address go in, the status, headers and body that
    /// the response sends come out.
    /// </summary>
    public class CTestWorkerRequest : SimpleWorkerRequest
    {
        /// <summary>
        /// Request headers, matched without regard to case.
        /// </summary>
        public readonly Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Response headers as sent; a later write for the same name replaces the earlier one.
        /// </summary>
        public readonly Dictionary<string, string> Sent = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Every response byte, whether sent from memory or from a file.
        /// </summary>
        public readonly MemoryStream Body = new MemoryStream();
        public string Method = "GET", RemoteAddress = "10.0.0.2";

        /// <summary>
        /// App path "/", the test output folder as physical path and file.ashx as the page; the
        /// writer is discarded because responses go through the overrides below.
        /// </summary>
        public CTestWorkerRequest() : base("/", AppDomain.CurrentDomain.BaseDirectory, "file.ashx", "", TextWriter.Null) { }

        public static HttpContext Context(CTestWorkerRequest request)
        {
            return new HttpContext(request) { ApplicationInstance = new HttpApplication() };
        }

        public string Text { get { return Encoding.UTF8.GetString(Body.ToArray()); } }
        public override string GetHttpVerbName() { return Method; }
        public override string GetRemoteAddress() { return RemoteAddress; }
        /// <summary>
        /// Known headers are looked up by their standard name in the same dictionary.
        /// </summary>
        public override string GetKnownRequestHeader(int index) { return GetUnknownRequestHeader(GetKnownRequestHeaderName(index)); }
        public override string GetUnknownRequestHeader(string name) { string value; return Headers.TryGetValue(name, out value) ? value : null; }
        public override string[][] GetUnknownRequestHeaders()
        {
            // Leaves out headers that have a known index, so they are not reported twice.
            return Headers.Where(h => GetKnownRequestHeaderIndex(h.Key) < 0).Select(h => new[] { h.Key, h.Value }).ToArray();
        }
        public override void SendKnownResponseHeader(int index, string value) { Sent[GetKnownResponseHeaderName(index)] = value; }
        public override void SendUnknownResponseHeader(string name, string value) { Sent[name] = value; }
        public override void SendResponseFromMemory(byte[] data, int length) { Body.Write(data, 0, length); }
        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            byte[] data = File.ReadAllBytes(filename);
            // A negative length means to the end of the file: offset 15 in 20 bytes sends 5.
            Body.Write(data, (int)offset, (int)(length < 0 ? data.Length - offset : length));
        }
    }

    public class WebTests
    {
        static string SampleFile()
        {
            string path = Path.Combine(UtilsTests.TempFolder(), "sample file.txt");
            File.WriteAllText(path, "0123456789abcdefghij");
            return path;
        }

        [Fact]
        public void GetUserIPTakesTheForwardedAddressFirst()
        {
            // With no current HttpContext the client IP is reported as NA.
            Assert.Equal("NA", CLibraryUtils.GetUserIP().ClientIP);
            var request = new CTestWorkerRequest();
            HttpContext.Current = CTestWorkerRequest.Context(request);
            var direct = CLibraryUtils.GetUserIP();
            Assert.Equal("10.0.0.2", direct.ClientIP);
            Assert.Null(direct.ProxyIP);
            Assert.Equal("10.0.0.2", direct.RequestIP);
            // With a forwarded list, its first entry becomes the client and the direct peer the
            // proxy.
            request.Headers["X-Forwarded-For"] = "203.0.113.9, 10.0.0.1";
            HttpContext.Current = CTestWorkerRequest.Context(request);
            var forwarded = CLibraryUtils.GetUserIP();
            Assert.Equal("203.0.113.9", forwarded.ClientIP);
            Assert.Equal("10.0.0.2", forwarded.ProxyIP);
            HttpContext.Current = null;
        }

        [Fact]
        public void GZipEncodePageCompressesWhereTheBrowserAcceptsIt()
        {
            // gzip wins when both are offered; with no header nothing is compressed and no
            // Content-Encoding is sent.
            foreach (string accepted in new[] { "gzip, deflate", "deflate", null })
            {
                var request = new CTestWorkerRequest();
                if (accepted != null) request.Headers["Accept-Encoding"] = accepted;
                var context = HttpContext.Current = CTestWorkerRequest.Context(request);
                Assert.Equal(accepted != null, CLibraryUtils.IsGZipSupported());
                CLibraryUtils.GZipEncodePage(context.Response);
                context.Response.Write("compressed page");
                // The final flush that ends a request, which closes the filter.
                typeof(HttpResponse).GetMethod("Flush", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic, null, new[] { typeof(bool) }, null).Invoke(context.Response, new object[] { true });
                // Decompress according to what was offered, then expect the original text.
                Stream body = new MemoryStream(request.Body.ToArray());
                if (accepted == "deflate") body = new DeflateStream(body, CompressionMode.Decompress);
                else if (accepted != null) body = new GZipStream(body, CompressionMode.Decompress);
                Assert.Equal("compressed page", new StreamReader(body).ReadToEnd());
                string encoding;
                request.Sent.TryGetValue("Content-Encoding", out encoding);
                Assert.Equal(accepted == null ? null : accepted.StartsWith("gzip") ? "gzip" : "deflate", encoding);
            }
            HttpContext.Current = null;
        }

        [Fact]
        public void DownloadFileSendsTheFileFromTheRangeStart()
        {
            string path = SampleFile();
            var request = new CTestWorkerRequest();
            var context = CTestWorkerRequest.Context(request);
            // No Range header: 200, the whole file, Accept-Ranges and an inline disposition with
            // the space URL-encoded.
            Assert.True(CFile.DownloadFile(context, path, "text/plain", 0));
            Assert.Equal(200, context.Response.StatusCode);
            Assert.Equal("0123456789abcdefghij", request.Text);
            Assert.Equal("bytes", request.Sent["Accept-Ranges"]);
            Assert.Equal("inline;filename=sample%20file.txt", request.Sent["Content-Disposition"]);

            request = new CTestWorkerRequest();
            // Open-ended range from byte 15: 206 with the last five bytes.
            request.Headers["Range"] = "bytes=15-";
            context = CTestWorkerRequest.Context(request);
            Assert.True(CFile.DownloadFile(context, path, "text/plain", 0));
            Assert.Equal(206, context.Response.StatusCode);
            Assert.Equal("fghij", request.Text);
            Assert.Equal("bytes 15-19/20", request.Sent["Content-Range"]);

            request = new CTestWorkerRequest();
            request.Headers["Range"] = "bytes=0-3";
            context = CTestWorkerRequest.Context(request);
            Assert.True(CFile.DownloadFile(context, path, "text/plain", 0));
            Assert.Equal("0123", request.Text);
            Assert.Equal("bytes 0-3/20", request.Sent["Content-Range"]);

            // Byte 20 is past the end of a 20-byte file, so the call fails with 416.
            request.Headers["Range"] = "bytes=20-";
            context = CTestWorkerRequest.Context(request);
            Assert.False(CFile.DownloadFile(context, path, "text/plain", 0));
            Assert.Equal(416, context.Response.StatusCode);
            request = new CTestWorkerRequest();
            request.Headers["Range"] = "bytes=5-";
            // An If-Range value that does not match drops the range and sends the whole file with
            // 200.
            request.Headers["If-Range"] = "\"old\"";
            context = CTestWorkerRequest.Context(request);
            var watch = System.Diagnostics.Stopwatch.StartNew();
            // With a non-zero last argument the same 20 bytes are expected to take at least 450
            // ms.
            Assert.True(CFile.DownloadFile(context, path, "text/plain", 20480));
            Assert.InRange(watch.ElapsedMilliseconds, 450, 5000);
            Assert.Equal(200, context.Response.StatusCode);
            Assert.Equal("0123456789abcdefghij", request.Text);
            context = CTestWorkerRequest.Context(new CTestWorkerRequest());
            // A missing file gives 404 and a POST gives 501, both returning false.
            Assert.False(CFile.DownloadFile(context, path + ".missing", "text/plain", 0));
            Assert.Equal(404, context.Response.StatusCode);
            context = CTestWorkerRequest.Context(new CTestWorkerRequest { Method = "POST" });
            Assert.False(CFile.DownloadFile(context, path, "text/plain", 0));
            Assert.Equal(501, context.Response.StatusCode);
        }

        [Fact]
        public void RangeDownloadHonoursRangeRequests()
        {
            string path = SampleFile();
            // Each case: Range header, status, body, Content-Range. The suffix -4 takes the last
            // four bytes, 16 to 19; -50 exceeds the file and clamps to the whole file but still
            // answers 206.
            foreach (var item in new[] { Tuple.Create((string)null, 200, "0123456789abcdefghij", "bytes 0-19/20"),
                                         Tuple.Create("bytes=5-9", 206, "56789", "bytes 5-9/20"),
                                         Tuple.Create("bytes=-4", 206, "ghij", "bytes 16-19/20"),
                                         Tuple.Create("bytes=-50", 206, "0123456789abcdefghij", "bytes 0-19/20") })
            {
                var request = new CTestWorkerRequest();
                if (item.Item1 != null) request.Headers["Range"] = item.Item1;
                var context = CTestWorkerRequest.Context(request);
                CFile.RangeDownload(path, context, "text/plain");
                // Flushing pushes status and headers through the worker request into Sent.
                context.Response.Flush();
                Assert.Equal(item.Item2, context.Response.StatusCode);
                Assert.Equal(item.Item3, request.Text);
                Assert.Equal(item.Item4, request.Sent["Content-Range"]);
                Assert.Equal("bytes", request.Sent["Accept-Ranges"]);
            }
            // A range starting past the end and a multi-range request are both refused with an
            // HttpException of 416, while Content-Range still reports the full span.
            foreach (string range in new[] { "bytes=25-30", "bytes=0-1,4-5" })
            {
                var request = new CTestWorkerRequest();
                request.Headers["Range"] = range;
                var context = CTestWorkerRequest.Context(request);
                Assert.Equal(416, Assert.Throws<HttpException>(() => CFile.RangeDownload(path, context, "text/plain")).GetHttpCode());
                context.Response.Flush();
                Assert.Equal("bytes 0-19/20", request.Sent["Content-Range"]);
            }
        }
    }
}
