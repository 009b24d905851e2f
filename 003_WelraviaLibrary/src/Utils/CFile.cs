/*
 * Streams a file from disk into an ASP.NET response and honours a single byte range requested by
 * the client. RangeDownload reads the range from the HTTP_RANGE server variable, throws a 416
 * HttpException for ranges it rejects, and hands the chosen span to Response.WriteFile before
 * completing the request. DownloadFile accepts only GET and HEAD, sends cache, ETag and
 * Last-Modified headers, and checks If-Range. It writes the span in 10240-byte packs, pausing
 * after each to hold a bytes-per-second speed and stopping if the client disconnects. It reports
 * failure through its return value and the status code.
 */
using System;
using System.Web;
using System.IO;
using System.Net;
using System.Text;
using System.Security.Cryptography;
using System.Threading;

namespace Welravia.Library.Utils
{
    public class CFile
    {

        public static void RangeDownload(string fullpath, HttpContext context, string mimeType)
        {
            // Offsets are inclusive: start and end begin as 0 and size-1, and length is the number
            // of bytes sent.
            long size, start, end, length, fp = 0;

            // The reader is used only for the file length and for Seek, whose result fp is the
            // offset that WriteFile starts from.
            using (StreamReader reader = new StreamReader(fullpath))
            {
                //Get the Size of the File	                                            

                size = reader.BaseStream.Length;
                start = 0;
                end = size - 1;
                length = size;
                // Body and headers are cleared so that nothing written earlier ends up before the
                // file bytes.
                context.Response.Clear();
                context.Response.ClearHeaders();
                context.Response.AddHeader("Accept-Ranges", "bytes");
                context.Response.ContentType = mimeType;

                string FileName = Path.GetFileName(fullpath);
                // The file name is URL-encoded as UTF-8 with + turned into %20, so my file.pdf is
                // sent as my%20file.pdf.
                context.Response.AddHeader("Content-Disposition", "inline;filename=" + HttpUtility.UrlEncode(FileName, System.Text.Encoding.UTF8).Replace("+", "%20"));


                if (!String.IsNullOrEmpty(context.Request.ServerVariables["HTTP_RANGE"]))
                {
                    // The requested span starts as the whole file. For example, bytes=-500 on a
                    // 2000-byte file gives 1500 to 1999.
                    long anotherStart = start;
                    long anotherEnd = end;
                    // A value like bytes=100-199 is split at '=' to leave 100-199.
                    string[] arr_split = context.Request.ServerVariables["HTTP_RANGE"].Split(new char[] { Convert.ToChar("=") });
                    string range = arr_split[1];

                    // Make sure the client hasn't sent us a multibyte range
                    if (range.IndexOf(",") > -1)
                    {
                        // The rejection still reports the whole file's extent in Content-Range.
                        context.Response.AddHeader("Content-Range", "bytes " + start + "-" + end + "/" + size);
                        throw new HttpException(416, "Requested Range Not Satisfiable");
                    }

                    // If the range starts with an '-' we start from the beginning
                    // If not, we forward the file pointer
                    // And make sure to get the end byte if spesified
                    if (range.StartsWith("-"))
                    {
                        // The n-number of the last bytes is requested, at most the whole file
                        anotherStart = Math.Max(0, size - Convert.ToInt64(range.Substring(1)));
                    }
                    else
                    {
                        // bytes=100-199 gives 100 to 199. bytes=100- has an empty end that
                        // TryParse rejects, so the end becomes size and is clipped to size-1
                        // below.
                        arr_split = range.Split(new char[] { Convert.ToChar("-") });
                        anotherStart = Convert.ToInt64(arr_split[0]);
                        long temp = 0;
                        anotherEnd = (arr_split.Length > 1 && Int64.TryParse(arr_split[1], out temp)) ? temp : size;
                    }
                    /* Check the range and make sure it's treated according to the specs.
                     * http://www.w3.org/Protocols/rfc2616/rfc2616-sec14.html
                     */
                    // End bytes can not be larger than $end.
                    anotherEnd = (anotherEnd > end) ? end : anotherEnd;
                    // Validate the requested range and return an error if it's not correct.
                    if (anotherStart > anotherEnd || anotherStart > size - 1 || anotherEnd >= size)
                    {
                        context.Response.AddHeader("Content-Range", "bytes " + start + "-" + end + "/" + size);
                        throw new HttpException(416, "Requested Range Not Satisfiable");
                    }
                    // Only a range that passed the checks replaces the whole-file defaults.
                    start = anotherStart;
                    end = anotherEnd;

                    length = end - start + 1; // Calculate new content length 
                    // Without a range fp stays 0, so the whole file is written.
                    fp = reader.BaseStream.Seek(start, SeekOrigin.Begin);
                    // 206 Partial Content marks the response as holding only the requested span.
                    context.Response.StatusCode = 206;
                }
            }

            // Notify the client the byte range we'll be outputting            
            context.Response.AddHeader("Content-Range", "bytes " + start + "-" + end + "/" + size);
            // The same headers are sent for a full response, which covers 0 to size-1.
            context.Response.AddHeader("Content-Length", length.ToString());

            // Start buffered download 
            context.Response.WriteFile(fullpath, fp, length);
            // CompleteRequest skips the rest of the pipeline straight to EndRequest.
            context.ApplicationInstance.CompleteRequest();
        }

        /// <summary>
        /// speed is in bytes per second, and 0 or less means no pause. The method returns false,
        /// setting a status code where it can, for refused requests and for any exception.
        /// </summary>
        public static bool DownloadFile(HttpContext httpContext, string filePath, string mimeType, long speed)
        {
            bool ret = true;
            try
            {
                string method = httpContext.Request.HttpMethod.ToUpper();
                if (!(method == "GET" || method == "HEAD"))
                {
                    // Any method other than GET or HEAD gets 501 before the file is opened.
                    httpContext.Response.StatusCode = (int)HttpStatusCode.NotImplemented;
                    return false;
                }
                if (!File.Exists(filePath))
                {
                    httpContext.Response.StatusCode = (int)HttpStatusCode.NotFound;
                    return false;
                }
                long startBytes = 0;
                // This is the size of each write, 10240 bytes.
                int packSize = 1024 * 10;
                string fileName = Path.GetFileName(filePath);
                FileStream myFile = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                BinaryReader reader = new BinaryReader(myFile);
                long fileLength = myFile.Length;
                // This is the inclusive last byte to send; a Range end can lower it.
                long endBytes = fileLength - 1;

                //milliseconds to wait after each pack so that speed (bytes a second) is kept; 0 sends at once
                int sleep = speed > 0 ? (int)Math.Floor(1000.0 * packSize / speed) + 1 : 0;

                // The "r" format gives the RFC 1123 date that Last-Modified expects.
                string lastUpdateTimeStr = File.GetLastWriteTimeUtc(filePath).ToString("r");
                // The tag is the encoded file name followed by the modification date, so it
                // changes whenever the file's last write time changes, to the second.
                string eTag = HttpUtility.UrlEncode(fileName, System.Text.Encoding.UTF8) + lastUpdateTimeStr;

                // Files longer than Int32.MaxValue bytes are refused with 413, and the reader is
                // closed before returning.
                if (myFile.Length > Int32.MaxValue)
                {
                    httpContext.Response.StatusCode = (int)HttpStatusCode.RequestEntityTooLarge;
                    reader.Close();
                    return false;
                }

                // The presence of a Range header is enough to try a partial response.
                bool useRange = httpContext.Request.Headers["Range"] != null;
                if (httpContext.Request.Headers["If-Range"] != null &&
                    httpContext.Request.Headers["If-Range"].Replace("\"", "") != eTag)
                {
                    //the client's copy is out of date: send the whole file
                    useRange = false;
                }

                try
                {
                    httpContext.Response.Clear();
                    httpContext.Response.ClearHeaders();
                    // Public caching is allowed, with an expiry one hour ahead.
                    httpContext.Response.Cache.SetCacheability(HttpCacheability.Public);
                    httpContext.Response.Cache.SetAllowResponseInBrowserHistory(true);
                    httpContext.Response.Cache.SetExpires(DateTime.Now.AddHours(1));
                    httpContext.Response.Buffer = false;  //for big file, use no cache to save server RAM
                    httpContext.Response.AddHeader("Accept-Ranges", "bytes");
                    // The tag goes out in quotes, which is why If-Range is compared above with its
                    // quotes removed.
                    httpContext.Response.AppendHeader("ETag", "\"" + eTag + "\"");
                    httpContext.Response.AppendHeader("Last-Modified", lastUpdateTimeStr);
                    httpContext.Response.ContentType = mimeType;
                    httpContext.Response.AddHeader("Content-Disposition", "inline;filename=" +
                        HttpUtility.UrlEncode(fileName, System.Text.Encoding.UTF8).Replace("+", "%20"));//fileName for save as dialog
                    httpContext.Response.AddHeader("Connection", "Keep-Alive");
                    httpContext.Response.ContentEncoding = Encoding.UTF8;

                    //Range of file
                    if (useRange)
                    {
                        httpContext.Response.StatusCode = (int)HttpStatusCode.PartialContent;
                        // bytes=500-999 splits into [bytes, 500, 999]. With bytes=500- the third
                        // piece is empty, so the end stays at the last byte.
                        string[] range = httpContext.Request.Headers["Range"].Split(new char[] { '=', '-' });
                        startBytes = Convert.ToInt64(range[1]);
                        long end;
                        // An end past the file is clamped to the last byte.
                        if (range.Length > 2 && Int64.TryParse(range[2], out end))
                            endBytes = Math.Min(end, fileLength - 1);
                        if (startBytes < 0 || startBytes >= fileLength || endBytes < startBytes)
                        {
                            //out of safe range
                            httpContext.Response.StatusCode = (int)HttpStatusCode.RequestedRangeNotSatisfiable;
                            // This return still passes through the finally below, which closes the
                            // file.
                            return false;
                        }
                    }

                    // Example: a range of 500-999 gives a Content-Length of 500.
                    httpContext.Response.AddHeader("Content-Length", (endBytes - startBytes + 1).ToString());

                    if (useRange)
                    {
                        httpContext.Response.AddHeader("Content-Range",
                            string.Format("bytes {0}-{1}/{2}", startBytes, endBytes, fileLength));
                    }

                    //set read pointer to Range
                    reader.BaseStream.Seek(startBytes, SeekOrigin.Begin);

                    //send
                    int maxCount = (int)Math.Ceiling((endBytes - startBytes + 1.0) / packSize); //division include demical, should be ceiled to int, or will cause extra empty pack

                    // Example: 25000 bytes from offset 0 give maxCount 3, sent as packs of 10240,
                    // 10240 and 4520. Each read is capped at what remains up to endBytes.
                    for (int i = 0; i < maxCount && httpContext.Response.IsClientConnected; i++)
                    {
                        httpContext.Response.BinaryWrite(reader.ReadBytes((int)Math.Min(packSize, endBytes + 1 - reader.BaseStream.Position)));
                        // With buffering off, Flush sends each pack to the client at once.
                        httpContext.Response.Flush();
                        // Example: a speed of 102400 gives sleep = floor(1000*10240/102400)+1 =
                        // 101 ms, about ten packs a second. Speeds above 10240000 give 1, which is
                        // skipped.
                        if (sleep > 1) Thread.Sleep(sleep);
                    }

                }
                catch
                {
                    // A failure while writing yields false, though headers and some bytes may
                    // already have been sent.
                    ret = false;
                }
                finally
                {
                    // Reader and stream are closed on every path through the inner try, including
                    // the 416 return.
                    reader.Close();
                    myFile.Close();
                }
            }
            catch
            {
                // Failures before the inner try, such as in opening the file, also yield false.
                ret = false;
            }
            return ret;
        }



    }

}
