/*
 * Checks sorting of nullable columns, content-condition blocks, the performance tracker, the
 * generic service router and the Power BI embedding helper against fixed inputs. The fixture
 * classes at the top are what the router tests reach by assembly, namespace and class name.
 * CPermissions records each module ID the router asks about, so a test can check that ID
 * afterwards. The Power BI test starts a loopback server through UtilsTests.Listen that plays both
 * the sign-in endpoint and the REST API. That server answers from a dictionary the test edits
 * while it runs, and the test stops it in a finally block.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Welravia.Library.Entities;
using Welravia.Library.ServiceRouter;
using Welravia.Library.Utils;
using Xunit;

namespace WelraviaLibrary.Tests
{
    /// <summary>
    /// Row type for the sort tests: one nullable column each of string, int, DateTime and double,
    /// plus a non-nullable decimal M that the sort is expected to reject.
    /// </summary>
    public class CRow
    {
        public string S { get; set; }
        public int? I { get; set; }
        public DateTime? D { get; set; }
        public double? Dbl { get; set; }
        public decimal M { get; set; }
    }

    /// <summary>
    /// Class-level Allow does not open every method: the methods below carry their own levels, and
    /// Unmarked, which has none, is expected to be refused.
    /// </summary>
    [CService(CServiceAccessLevel.Allow)]
    public class CTestService
    {
        public static CTestService Instance { get { return new CTestService(); } }
        /// <summary>
        /// Name falls back to "World" when the JSON omits it, Times comes from the JSON and
        /// AuthUserID is expected to be filled from the caller's CServiceProps, so {"Times":2} from
        /// user 5 yields "World2/5".
        /// </summary>
        [CService(CServiceAccessLevel.Allow)]
        public string Greet([CService(defaultValue: "World")] string Name, int Times, int AuthUserID) { return Name + Times + "/" + AuthUserID; }
        [CService(CServiceAccessLevel.Allow)]
        public string Pick(int A) { return "one"; }
        /// <summary>
        /// Same name as the Allow overload above but denied: JSON carrying both A and B is expected
        /// to land here and return no data, so the overload is picked by the supplied keys.
        /// </summary>
        [CService(CServiceAccessLevel.Deny)]
        public string Pick(int A, int B) { return "two"; }
        [CService(CServiceAccessLevel.AllowAnonymous)]
        public string Open() { return "open"; }
        public string Unmarked() { return "unmarked"; }
        /// <summary>
        /// Returns an object rather than a string, which the router is expected to hand back as
        /// JSON text with IsSerialized set.
        /// </summary>
        [CService(CServiceAccessLevel.Allow)]
        public CRow Row() { return new CRow { S = "x" }; }
        /// <summary>
        /// The exception message is expected to come back as ErrorMessage with error type Unknown
        /// instead of escaping the call.
        /// </summary>
        [CService(CServiceAccessLevel.Allow)]
        public string Fail() { throw new InvalidOperationException("boom"); }
    }

    /// <summary>
    /// Module-based access: Twice has no mark of its own yet runs whenever the permission provider
    /// grants CanView for module 7, unlike Unmarked in the Allow class above.
    /// </summary>
    [CService(CServiceAccessLevel.AllowFullAccessBasedOnModule, moduleID: 7)]
    public class CModuleService
    {
        public static CModuleService Instance { get { return new CModuleService(); } }
        public int Twice(int N) { return N * 2; }
    }

    /// <summary>
    /// Permission stub: answers every module with the current CanView value and appends each
    /// requested module ID to Asked.
    /// </summary>
    public class CPermissions : IPermissionProvider
    {
        public bool CanView;
        public List<int> Asked = new List<int>();
        public CECommonPermissionBase ModulePermission(CEntityBase user, int moduleID)
        {
            Asked.Add(moduleID);
            return new CECommonPermissionBase { CanView = CanView };
        }
    }

    public class MiscTests
    {
        /// <summary>
        /// Sorts three rows, one with every column null, by column name col and maps each row
        /// through key to text; Convert.ToString turns a null key into "", which is how the null
        /// row appears in the expected arrays.
        /// </summary>
        static List<string> SortBy(string col, SortOrder order, Func<CRow, object> key)
        {
            var rows = new List<CRow>
            {
                new CRow { S = "b", I = 2, D = new DateTime(2020, 2, 1), Dbl = 2.5, },
                new CRow { S = null, I = null, D = null, Dbl = null },
                new CRow { S = "a", I = 10, D = new DateTime(2019, 1, 1), Dbl = -1 },
            };
            CSortUtils.Sort(rows, col, order);
            return rows.Select(r => Convert.ToString(key(r))).ToList();
        }

        [Fact]
        public void SortOrdersEachTypeWithNullsFirst()
        {
            // Nulls come first in both directions; only the non-null values swap.
            Assert.Equal(new[] { "", "a", "b" }, SortBy("S", SortOrder.Ascending, r => r.S));
            Assert.Equal(new[] { "", "b", "a" }, SortBy("S", SortOrder.Descending, r => r.S));
            // Compared as numbers: 2 before 10 ascending, where a text order would put "10" first.
            Assert.Equal(new[] { "", "2", "10" }, SortBy("I", SortOrder.Ascending, r => r.I));
            Assert.Equal(new[] { "", "10", "2" }, SortBy("I", SortOrder.Descending, r => r.I));
            // Sorts by the date column but prints names: the 2020 date belongs to "b" and the 2019
            // one to "a".
            Assert.Equal(new[] { "", "b", "a" }, SortBy("D", SortOrder.Descending, r => r.S));
            // Invariant culture keeps the decimal point, so 2.5 reads "2.5" on any machine
            // culture.
            Assert.Equal(new[] { "", "-1", "2.5" }, SortBy("Dbl", SortOrder.Ascending, r => r.Dbl?.ToString(System.Globalization.CultureInfo.InvariantCulture)));
            Assert.Equal(new[] { "", "2.5", "-1" }, SortBy("Dbl", SortOrder.Descending, r => r.Dbl?.ToString(System.Globalization.CultureInfo.InvariantCulture)));
            // Without an order argument the sort is expected to run ascending.
            var rows = new List<CRow> { new CRow { I = 3 }, new CRow { I = 1 } };
            CSortUtils.Sort(rows, "I");
            Assert.Equal(1, rows[0].I);
            // The decimal column M is expected to fail with an exception saying the type is not
            // implemented.
            Assert.Contains("is not implemented", Assert.Throws<Exception>(() => CSortUtils.Sort(rows, "M")).Message);
        }

        [Fact]
        public void ContentConditionsKeepOrDropTheirBlocks()
        {
            var conditions = new CContentConditions { new CContentCondition { Name = "PAID", Value = true }, new CContentCondition { Name = "VIP", Value = false } };
            string content = "A%condition:PAID%paid%!condition:PAID%%condition:!PAID%unpaid%!condition:!PAID%" +
                             "%condition:VIP%vip%!condition:VIP%%condition:!VIP%plain%!condition:!VIP%%condition:OTHER%x%!condition:OTHER%B";
            // Trace: PAID true keeps "paid" and drops the !PAID block, VIP false drops "vip" and
            // keeps "plain", and the unknown OTHER block is dropped, leaving A+paid+plain+B.
            Assert.Equal("ApaidplainB", conditions.ReplaceContentConditions(content));
        }

        [Fact]
        public void PerformanceTrackerCountsOnlyWhenEnabled()
        {
            // Tracking is off by default, so this start and end pair records nothing and ToString
            // gives an empty string.
            var tracker = new CPerformanceTracker();
            tracker.StartTracking("q");
            tracker.EndTracking("q");
            Assert.Equal("", tracker.ToString());
            tracker.EnableTracking = true;
            tracker.StartTracking("q");
            // Two starts then two ends of one name add up to a single line with count 2; ending a
            // name that was never started is passed over without error.
            tracker.StartTracking("q");
            tracker.EndTracking("q");
            tracker.EndTracking("q");
            tracker.EndTracking("unknown");
            Assert.Matches(@"^q, Time\(ticks\): \d+, Time\(seconds\): [\d.]+, #: 2\s*$", tracker.ToString());
            // A third end for q, with no start left open, is expected to throw.
            Assert.Equal("Error while tracking for q", Assert.Throws<Exception>(() => tracker.EndTracking("q")).Message);
        }

        const string Asm = "WelraviaLibrary.Tests", Ns = "WelraviaLibrary.Tests";

        [Fact]
        public void ServiceRouterCallsAllowedMethodsOnly()
        {
            var router = new CGenericServiceRouter();
            var user = new CServiceProps { AuthUserID = 5, AuthUser = new CEntityBase() };
            // The router's own built-in method; only Param1 is sent, and the 3 in the expected
            // text does not come from the JSON.
            var own = router.CallGenericMethod(user, "WelraviaLibrary", "Welravia.Library.ServiceRouter", "CGenericServiceRouter", "TestHelloTwoParam", "{\"Param1\":\"x\"}");
            Assert.Equal("Test message x 3.", own.Data);
            Assert.Equal(enCEServiceErrorType.None, own.ErrorType);
            Assert.Equal("Test message.", router.CallGenericMethod(user, "WelraviaLibrary", "Welravia.Library.ServiceRouter", "CGenericServiceRouter", "TestHello", null).Data);
            // AddShortHand exists but is not open to service calls, giving the numbered message
            // and NotImplemented, whereas an unknown name gives a plain "Method not implemented".
            var denied = router.CallGenericMethod(user, "WelraviaLibrary", "Welravia.Library.ServiceRouter", "CGenericServiceRouter", "AddShortHand", "{}");
            Assert.Equal("Method not implemented or access not specified (2).", denied.ErrorMessage);
            Assert.Equal(enCEServiceErrorType.NotImplemented, denied.ErrorType);

            Assert.Equal("World2/5", router.CallGenericMethod(user, Asm, Ns, "CTestService", "Greet", "{\"Times\":2}").Data);
            Assert.Equal("Method not implemented", router.CallGenericMethod(user, Asm, Ns, "CTestService", "Missing", null).ErrorMessage);
            Assert.Equal("one", router.CallGenericMethod(user, Asm, Ns, "CTestService", "Pick", "{\"A\":1}").Data);
            Assert.Null(router.CallGenericMethod(user, Asm, Ns, "CTestService", "Pick", "{\"A\":1,\"B\":2}").Data);
            Assert.Equal(enCEServiceErrorType.NotImplemented, router.CallGenericMethod(user, Asm, Ns, "CTestService", "Unmarked", null).ErrorType);
            var row = router.CallGenericMethod(user, Asm, Ns, "CTestService", "Row", null);
            Assert.True(row.IsSerialized);
            Assert.Contains("\"S\":\"x\"", (string)row.Data);
            var fail = router.CallGenericMethod(user, Asm, Ns, "CTestService", "Fail", null);
            Assert.Equal("boom", fail.ErrorMessage);
            Assert.Equal(enCEServiceErrorType.Unknown, fail.ErrorType);

            // No AuthUser and no AuthUserID: only the AllowAnonymous method answers.
            var anonymous = new CServiceProps();
            Assert.Equal("open", router.CallGenericMethod(anonymous, Asm, Ns, "CTestService", "Open", null).Data);
            Assert.Null(router.CallGenericMethod(anonymous, Asm, Ns, "CTestService", "Greet", "{}").Data);

            // Once "test" is registered as a short name for the fixture class, assembly and
            // namespace may be passed as null.
            router.AddShortHand("test", Asm, Ns, "CTestService");
            Assert.Equal("open", router.CallGenericMethod(anonymous, null, null, "test", "Open", null).Data);
        }

        [Fact]
        public void ServiceRouterAsksThePermissionProviderForModuleClasses()
        {
            var router = new CGenericServiceRouter();
            // CanView true: the call runs and the provider is asked exactly once, for the module
            // ID in the class attribute.
            var permissions = new CPermissions { CanView = true };
            var user = new CServiceProps { AuthUserID = 5, AuthUser = new CEntityBase(), PermissionProvider = permissions };
            Assert.Equal(8, router.CallGenericMethod(user, Asm, Ns, "CModuleService", "Twice", "{\"N\":4}").Data);
            Assert.Equal(7, permissions.Asked.Single());
            // Flipping the same provider's flag makes the identical call come back empty with
            // NotImplemented.
            permissions.CanView = false;
            var denied = router.CallGenericMethod(user, Asm, Ns, "CModuleService", "Twice", "{\"N\":4}");
            Assert.Null(denied.Data);
            Assert.Equal(enCEServiceErrorType.NotImplemented, denied.ErrorType);
        }

        [Fact]
        public void PowerBIChecksItsSettingsThenSignsInAndEmbedsTheFirstItem()
        {
            // Each bad setting is expected to be reported in ErrorMessage, one check per case;
            // EmbedTile is asynchronous, hence Result.
            var bi = new CPowerBI { ClientId = "not-a-guid" };
            Assert.StartsWith("ClientId must be a Guid", bi.EmbedReport().ErrorMessage);
            bi = new CPowerBI { Username = "" };
            Assert.StartsWith("Username is empty", bi.EmbedDashboard().ErrorMessage);
            bi = new CPowerBI { Password = null };
            Assert.StartsWith("Password is empty", bi.EmbedTile().Result.ErrorMessage);
            Assert.StartsWith("ClientId is empty", new CPowerBI { ClientId = "" }.EmbedReport().ErrorMessage);
            // A token 90.5 minutes ahead is expected to report 90 whole minutes.
            var token = new Microsoft.PowerBI.Api.Models.EmbedToken { Expiration = DateTime.UtcNow.AddMinutes(90.5) };
            Assert.Equal(90, new CEmbedConfig { EmbedToken = token }.MinutesToExpiration);

            // A token endpoint and Power BI REST calls of the test's own.
            string issued = Guid.NewGuid().ToString("N"), group = new CPowerBI().GroupId.ToString();
            Guid report = Guid.NewGuid(), dashboard = Guid.NewGuid(), tile = Guid.NewGuid();
            string Item(Guid id) => "{\"id\":\"" + id + "\",\"embedUrl\":\"https://embed/" + id + "\"}";
            // Each list puts the target item first and a random one second, so a matching result
            // shows the first item was taken.
            string List(Guid id) => "{\"value\":[" + Item(id) + "," + Item(Guid.NewGuid()) + "]}";
            string View(Guid id) => "{\"token\":\"view-" + id + "\",\"expiration\":\"2030-01-01T00:00:00Z\"}";
            // Canned answers keyed by HTTP method plus the path with the /v1.0/myorg/ prefix
            // removed; the listener thread reads this dictionary on each request.
            var answers = new Dictionary<string, string>
            {
                { "GET groups/" + group + "/reports", List(report) },
                { "POST groups/" + group + "/reports/" + report + "/GenerateToken", View(report) },
                { "GET groups/" + group + "/dashboards", List(dashboard) },
                { "GET groups/" + group + "/dashboards/" + dashboard + "/tiles", List(tile) },
                { "POST groups/" + group + "/dashboards/" + dashboard + "/tiles/" + tile + "/GenerateToken", View(tile) }
            };
            string root;
            var listener = UtilsTests.Listen(ctx =>
            {
                string text = new System.IO.StreamReader(ctx.Request.InputStream).ReadToEnd(), answer;
                // Sign-in succeeds only for a password grant with the expected resource, client
                // ID, user name and password; any other form gets 400 with invalid_grant.
                if (ctx.Request.Url.AbsolutePath == "/common/oauth2/token")
                {
                    var form = System.Web.HttpUtility.ParseQueryString(text);
                    bool signedIn = form["grant_type"] == "password" && form["resource"] == "https://analysis.windows.net/powerbi/api"
                        && form["client_id"] == "11111111-2222-3333-4444-555555555555" && form["username"] == "ann@local" && form["password"] == "right";
                    ctx.Response.StatusCode = signedIn ? 200 : 400;
                    answer = signedIn ? "{\"access_token\":\"" + issued + "\"}" : "{\"error\":\"invalid_grant\"}";
                }
                else if (ctx.Request.Headers["Authorization"] != "Bearer " + issued
                    || !answers.TryGetValue(ctx.Request.HttpMethod + " " + ctx.Request.Url.AbsolutePath.Replace("/v1.0/myorg/", ""), out answer))
                {
                    ctx.Response.StatusCode = 401;
                    answer = "{}";
                }
                byte[] bytes = System.Text.Encoding.UTF8.GetBytes(answer);
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            }, out root);
            try
            {
                bi = new CPowerBI { ApiUrl = root, AuthorityUrl = root + "common/oauth2/authorize/", ClientId = "11111111-2222-3333-4444-555555555555", Username = "ann@local", Password = "right" };
                var embed = bi.EmbedReport();
                Assert.Equal(new[] { report.ToString(), "https://embed/" + report, "view-" + report }, new[] { embed.Id, embed.EmbedUrl, embed.EmbedToken.Token });
                embed = bi.EmbedTile().Result;
                Assert.Equal(new[] { tile.ToString(), dashboard.ToString(), "https://embed/" + tile, "view-" + tile }, new[] { embed.Id, embed.DashboardId, embed.EmbedUrl, embed.EmbedToken.Token });
                // Emptying the tile list while the listener runs makes the next EmbedTile find the
                // dashboard but no tile.
                answers["GET groups/" + group + "/dashboards/" + dashboard + "/tiles"] = "{\"value\":[]}";
                Assert.Equal("Dashboard has no tiles.", bi.EmbedTile().Result.ErrorMessage);
                // A wrong password makes sign-in return 400, and the failure surfaces as an
                // AggregateException mentioning invalid_grant rather than as an ErrorMessage.
                bi.Password = "wrong";
                Assert.Contains("invalid_grant", Assert.Throws<AggregateException>(() => bi.EmbedReport()).InnerException.Message);
            }
            finally { listener.Stop(); }
        }
    }
}
