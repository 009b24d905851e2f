/*
 * Checks the CLibraryUtils helpers: lenient conversions with fallbacks, file-name cleanup,
 * serializers, text and date helpers, property-path reflection, the entity log and a URL status
 * probe. TempFolder gives a test a fresh folder under the system temp path. Listen starts a
 * loopback HTTP server that this file and the Power BI test share; it hands the root URL back
 * through root and returns the running listener, which the caller stops in a finally block.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Welravia.Library.Entities;
using Welravia.Library.Utils;
using Xunit;

namespace WelraviaLibrary.Tests
{
    /// <summary>
    /// CInner mixes a property and a public field, and DetailedCompare is expected to report
    /// differences in both.
    /// </summary>
    public class CInner { public int Count { get; set; } public string Note; }
    /// <summary>
    /// Inner starts as a new object, so the path Inner.Count has an object to set on.
    /// </summary>
    public class COuter { public CInner Inner { get; set; } = new CInner(); public string Title { get; set; } }
    /// <summary>
    /// Derived settings type: base values must carry over while Extra stays at its default.
    /// </summary>
    public class CAppSettingsEx : CAppSettings { public int Extra { get; set; } }

    public class UtilsTests
    {
        public static string TempFolder()
        {
            // A random GUID in N format keeps folders from different tests apart.
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Fact]
        public void ForceConversionsTakeGoodInputAndFallBackOnMissingOrWrong()
        {
            Assert.True(CLibraryUtils.ForceBool("1"));
            Assert.True(CLibraryUtils.ForceBool("True"));
            Assert.False(CLibraryUtils.ForceBool(null));
            Assert.True(CLibraryUtils.ForceBool("maybe", true));
            // Surrounding spaces and a thousands separator are accepted: " 1,234 " reads as 1234.
            Assert.Equal(1234, CLibraryUtils.ForceInt(" 1,234 "));
            Assert.Equal(7, CLibraryUtils.ForceInt("abc", 7));
            Assert.Equal(0, CLibraryUtils.ForceInt(null));
            Assert.Equal(5, CLibraryUtils.ForceIntN(5L));
            Assert.Null(CLibraryUtils.ForceIntN(null));
            Assert.Null(CLibraryUtils.ForceIntN("x"));
            // 70000 is outside the short range, so the fallback 1 comes back instead of an
            // overflow.
            Assert.Equal((short)1, CLibraryUtils.ForceShort("70000", 1));
            Assert.Equal(9L, CLibraryUtils.ForceLng("x", 9));
            Assert.Equal(9L, CLibraryUtils.ForceLng(null, 9));
            Assert.Equal(2.5, CLibraryUtils.ForceDouble(2.5f, 0));
            Assert.Equal(1.5, CLibraryUtils.ForceDouble(null, 1.5));
            Assert.Equal(1.5f, CLibraryUtils.ForceFloat(null, 1.5f));
            Assert.Equal(3.0, CLibraryUtils.ForceDoubleN("x", 3.0));
            Assert.Null(CLibraryUtils.ForceDoubleN(null, null));
            Assert.Equal("", CLibraryUtils.ForceString(null));
            Assert.Equal("12", CLibraryUtils.ForceString(12));
            Assert.Equal(new DateTime(2020, 1, 2), CLibraryUtils.ForceDateN("2020-01-02"));
            Assert.Null(CLibraryUtils.ForceDateN("not a date"));
            Assert.Null(CLibraryUtils.ForceDateN(null));
            // ForceDate falls back to 1 January 1900 where ForceDateN gives null.
            Assert.Equal(new DateTime(1900, 1, 1), CLibraryUtils.ForceDate("not a date"));
        }

        [Fact]
        public void FileNamesAreSanitizedAndFoldersCreated()
        {
            // The second argument replaces each invalid character; without it the character is
            // dropped, as with the NUL.
            Assert.Equal("a_b", CLibraryUtils.SanitizeFileName("a/b", "_"));
            Assert.Equal("ab", CLibraryUtils.SanitizeFileName("a\0b"));
            Assert.Null(CLibraryUtils.SanitizeFileName(null));
            Assert.Equal("Sheet1", CLibraryUtils.SanitizeOfficeFileName("[Sheet]1"));
            string dir = Path.Combine(TempFolder(), "x", "y", "z");
            Assert.True(CLibraryUtils.CreateDirectory(dir));
            Assert.True(Directory.Exists(dir));
            // A second call on an existing folder still returns true.
            Assert.True(CLibraryUtils.CreateDirectory(dir));
        }

        [Fact]
        public void SerializationRoundTrips()
        {
            var person = new CEPerson { ID = 3, Name = "Ann" };
            var back = CEntityBase.Deserialize<CEPerson>(CEntityBase.Serialize(person));
            Assert.Equal("Ann", back.Name);
            Assert.Equal(3, back.ID);
            Assert.Equal(new List<int> { 1, 2 }, CLibraryUtils.DeserializeSimple<List<int>>(CLibraryUtils.SerializeSimple(new List<int> { 1, 2 })));
            string xml = CLibraryUtils.SerializeXML(new CAppSettings { AppName = "App" });
            Assert.Contains("<AppName>App</AppName>", xml);
            Assert.Equal("App", CLibraryUtils.DeserializeXML<CAppSettings>(xml).AppName);

            var table = new DataTable();
            table.Columns.Add("ID", typeof(int));
            table.Columns.Add("Name", typeof(string));
            table.Rows.Add(1, "Ann");
            table.Rows.Add(2, "Bob");
            // DataSetToJSON takes the row collection and yields one JSON object per row keyed by
            // column name, with ID kept numeric.
            var json = Newtonsoft.Json.Linq.JArray.Parse(CLibraryUtils.DataSetToJSON(table.Rows));
            Assert.Equal(2, json.Count);
            Assert.Equal("Bob", (string)json[1]["Name"]);
            Assert.Equal(1, (int)json[0]["ID"]);
        }

        [Fact]
        public void TextHelpers()
        {
            Assert.Equal("a&b c", CLibraryUtils.HtmlDecode("a&amp;b c"));
            // With the flag set, &nbsp; stays encoded while other entities are decoded.
            Assert.Equal("a&b&nbsp;c", CLibraryUtils.HtmlDecode("a&amp;b&nbsp;c", true));
            // A soft hyphen turns into a plain hyphen.
            Assert.Equal("a-b", CLibraryUtils.HtmlDecode("a\u00ADb"));
            Assert.Null(CLibraryUtils.HtmlDecode(null));
            // With true, whitespace runs are dropped; without it they stay as tokens of their own.
            Assert.Equal(new[] { "Hello", "world" }, CLibraryUtils.TextToWords("Hello  world", true));
            Assert.Equal(new[] { "Hello", "  ", "world" }, CLibraryUtils.TextToWords("Hello  world"));
            Assert.Equal(CLibraryUtils.TextToWords(""), CLibraryUtils.TextToWords(null));
            // Edit distance, so lower means closer: kitten to sitting takes three single-character
            // changes, equal strings give 0.
            Assert.Equal(3, CLibraryUtils.StringGetSimilarity("kitten", "sitting"));
            Assert.Equal(0, CLibraryUtils.StringGetSimilarity("same", "same"));
            // Not plain AddDays: 31 January plus 30 days would be 2 March, yet 28 February is
            // expected; 30 January minus 60 would be 1 December, yet 30 November is expected. The
            // 10-day step matches plain AddDays.
            Assert.Equal(new DateTime(2021, 2, 28), CLibraryUtils.DateAddDaysMapped(new DateTime(2021, 1, 31), 30));
            Assert.Equal(new DateTime(2021, 2, 10), CLibraryUtils.DateAddDaysMapped(new DateTime(2021, 1, 31), 10));
            Assert.Equal(new DateTime(2020, 11, 30), CLibraryUtils.DateAddDaysMapped(new DateTime(2021, 1, 30), -60));
        }

        [Fact]
        public void ReflectionHelpers()
        {
            var ex = CLibraryUtils.BaseTypeToDerivedType<CAppSettings, CAppSettingsEx>(new CAppSettings { AppName = "App", CodeModeID = 4 });
            Assert.Equal("App", ex.AppName);
            Assert.Equal(4, ex.CodeModeID);
            Assert.Throws<ArgumentNullException>(() => CLibraryUtils.BaseTypeToDerivedType<CAppSettings, CAppSettingsEx>(null));

            var outer = new COuter { Title = "T" };
            // With true, each property is written as "Name: value" followed by <br/>.
            Assert.Contains("Title: T<br/>", CLibraryUtils.ToString(outer, true));
            Assert.Equal("", CLibraryUtils.ToString(null, false));
            string path = CLibraryUtils.GetPropertyPath<COuter>(o => o.Inner.Count);
            Assert.Equal("Inner.Count", path);
            CLibraryUtils.SetPropertyPathValue(outer, path, "5");
            Assert.Equal(5, outer.Inner.Count);
            // String input goes through the lenient conversion, so "1,000" sets 1000; the int 12
            // becomes "12" for a string property.
            CLibraryUtils.SetPropertyPathValue(outer, path, "1,000");
            Assert.Equal(1000, outer.Inner.Count);
            CLibraryUtils.SetPropertyPathValue(outer, "Title", 12);
            Assert.Equal("12", outer.Title);

            var person = new CEPerson { ID = 1, Name = "Ann", KeywordsCache = "skip" };
            // Only Name and the select-from text appear, each followed by a space; ID and the
            // KeywordsCache value are left out.
            Assert.Equal("Ann tblPerson main ", CLibraryUtils.GetEntityKeywords(person));
            var diff = CLibraryUtils.DetailedCompare(new CInner { Count = 1 }, new CInner { Count = 2 });
            Assert.Equal("Count", Assert.Single(diff).Prop);
            Assert.Empty(CLibraryUtils.DetailedCompare(new CInner { Count = 1 }, new CInner { Count = 1 }));
            Assert.Equal("Note", Assert.Single(CLibraryUtils.DetailedCompare(new CInner(), new CInner { Note = "n" })).Prop);
            // Both sides share the same Inner object, so only Title differs, with null on the
            // left.
            var missing = Assert.Single(CLibraryUtils.DetailedCompare(new COuter { Inner = outer.Inner }, new COuter { Inner = outer.Inner, Title = "T" }));
            Assert.Equal("Title", missing.Prop);
            Assert.Null(missing.valA);
            Assert.Equal("T", missing.valB);

            Assert.Equal("main.Name AS Name", CLibraryUtils.GetEntityAttributeSettings(typeof(CEPerson), "Name").DBSelectClause);
            Assert.Equal("NONE", CLibraryUtils.GetEntityAttributeSettings(typeof(CEPerson), "KeywordsCache").DBFieldName);
            // An unknown property name yields a placeholder clause rather than null or an
            // exception.
            Assert.Equal("1 AS NONE", CLibraryUtils.GetEntityAttributeSettings(typeof(CEPerson), "Missing").DBSelectClause);
        }

        [Fact]
        public void LogEntityWritesItsArchiveUnderTheLogFolder()
        {
            string folder = TempFolder();
            var settings = new CAppSettings { LogFolder = folder };
            CLibraryUtils.LogEntity(settings, new CEPerson { ID = 42, Name = "Ann|B" }, "people");
            CLibraryUtils.LogEntity(settings, new CEPerson { ID = 42, Name = "Cy\r\nDe" }, "people");
            // Expected layout: Archives, today's date, the category, the table name, then the
            // entity ID as file name.
            string file = Path.Combine(folder, "Archives", DateTime.Now.ToString("yyyy-MM-dd"), "people", "tblPerson", "42.txt");
            string[] lines = File.ReadAllLines(file).Select(l => l.TrimEnd('\r')).ToArray();
            // The header is written once, every column followed by a pipe; the second call appends
            // only a row.
            Assert.Equal("ID|Name|Born|KeywordsCache|DBSelectFrom|", lines[0]);
            // Pipes and line breaks in values are written as character references, keeping each
            // record on one line with its columns aligned.
            Assert.Equal("42|Ann&#166;B|||tblPerson main|", lines[1]);
            Assert.StartsWith("42|Cy&#13;&#10;De|", lines[2]);
            // With no settings the call is expected to return without throwing.
            CLibraryUtils.LogEntity(null, new CEPerson(), "people");
        }

        /// <summary>
        /// An HTTP server on 127.0.0.1 at root (ending in /) that answers each request with handler.
        /// </summary>
        public static HttpListener Listen(Action<HttpListenerContext> handler, out string root)
        {
            // Port 0 lets the system pick a free port; the probe is closed again so HttpListener
            // can bind that port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            root = "http://127.0.0.1:" + port + "/";
            var listener = new HttpListener();
            listener.Prefixes.Add(root);
            listener.Start();
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext ctx;
                    // GetContext throws once Stop is called, which ends this thread.
                    try { ctx = listener.GetContext(); } catch { return; }
                    handler(ctx);
                    // Closing after the handler sends whatever it wrote, so handlers need not
                    // close the response.
                    ctx.Response.Close();
                }
            }) { IsBackground = true }.Start();
            return listener;
        }

        [Fact]
        public void GetURLStatusCodeReadsTheStatusAndFollowsAFound()
        {
            // Assigned before the lambda is created so the lambda may read root, which Listen
            // fills in before any request arrives.
            string root = null;
            var listener = Listen(ctx =>
            {
                string p = ctx.Request.Url.AbsolutePath;
                if (p == "/ok") ctx.Response.StatusCode = 200;
                else if (p == "/moved") { ctx.Response.StatusCode = 302; ctx.Response.RedirectLocation = root + "ok"; }
                else ctx.Response.StatusCode = 404;
            }, out root);
            try
            {
                Assert.Equal(HttpStatusCode.OK, CLibraryUtils.GetURLStatusCode(root + "ok"));
                Assert.Equal(HttpStatusCode.NotFound, CLibraryUtils.GetURLStatusCode(root + "gone"));
                // A 302 answer is expected to come back as 1200, not as the redirect code or the
                // target's 200.
                Assert.Equal((HttpStatusCode)1200, CLibraryUtils.GetURLStatusCode(root + "moved"));
                // After the calls, SSL 3 is expected to be absent from the process-wide protocol
                // flags.
                Assert.False(ServicePointManager.SecurityProtocol.HasFlag(SecurityProtocolType.Ssl3));
            }
            finally { listener.Stop(); }
        }
    }
}
