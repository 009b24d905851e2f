// Stand-in for the Power BI client library (Microsoft.PowerBI.Api), which NuGet does not serve here.
// It holds only what CPowerBI calls. Each call sends its REST request to the base address given,
// with the credentials, and reads the JSON answer.
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.PowerBI.Api.Models;
using Microsoft.Rest;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Microsoft.PowerBI.Api
{
    public class PowerBIClient : IDisposable
    {
        private readonly HttpClient _http = new HttpClient();
        private readonly ServiceClientCredentials _credentials;

        public Uri BaseUri { get; }
        public ReportsOperations Reports { get; }
        public DashboardsOperations Dashboards { get; }
        public TilesOperations Tiles { get; }

        public PowerBIClient(Uri baseUri, ServiceClientCredentials credentials)
        {
            BaseUri = baseUri;
            _credentials = credentials;
            Reports = new ReportsOperations(this);
            Dashboards = new DashboardsOperations(this);
            Tiles = new TilesOperations(this);
        }

        internal async Task<T> SendAsync<T>(HttpMethod method, string path, object body = null)
        {
            var request = new HttpRequestMessage(method, new Uri(BaseUri, "v1.0/myorg/" + path));
            if (body != null)
                request.Content = new StringContent(JsonConvert.SerializeObject(body, new StringEnumConverter()), Encoding.UTF8, "application/json");
            await _credentials.ProcessHttpRequestAsync(request, CancellationToken.None).ConfigureAwait(false);
            HttpResponseMessage response = await _http.SendAsync(request).ConfigureAwait(false);
            string json = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            if (!response.IsSuccessStatusCode)
                throw new HttpOperationException("Operation returned an invalid status code '" + response.StatusCode + "': " + json);
            return JsonConvert.DeserializeObject<T>(json);
        }

        public void Dispose()
        {
            _http.Dispose();
        }
    }

    public class ReportsOperations
    {
        private readonly PowerBIClient _client;
        internal ReportsOperations(PowerBIClient client) { _client = client; }

        public ODataResponseList<Report> GetReportsInGroup(Guid groupId)
        {
            return _client.SendAsync<ODataResponseList<Report>>(HttpMethod.Get, "groups/" + groupId + "/reports").GetAwaiter().GetResult();
        }

        public EmbedToken GenerateTokenInGroup(Guid groupId, Guid reportId, GenerateTokenRequest request)
        {
            return _client.SendAsync<EmbedToken>(HttpMethod.Post, "groups/" + groupId + "/reports/" + reportId + "/GenerateToken", request).GetAwaiter().GetResult();
        }
    }

    public class DashboardsOperations
    {
        private readonly PowerBIClient _client;
        internal DashboardsOperations(PowerBIClient client) { _client = client; }

        public ODataResponseList<Dashboard> GetDashboardsInGroup(Guid groupId)
        {
            return GetDashboardsInGroupAsync(groupId).GetAwaiter().GetResult();
        }

        public Task<ODataResponseList<Dashboard>> GetDashboardsInGroupAsync(Guid groupId)
        {
            return _client.SendAsync<ODataResponseList<Dashboard>>(HttpMethod.Get, "groups/" + groupId + "/dashboards");
        }

        public EmbedToken GenerateTokenInGroup(Guid groupId, Guid dashboardId, GenerateTokenRequest request)
        {
            return _client.SendAsync<EmbedToken>(HttpMethod.Post, "groups/" + groupId + "/dashboards/" + dashboardId + "/GenerateToken", request).GetAwaiter().GetResult();
        }

        public Task<ODataResponseList<Tile>> GetTilesInGroupAsync(Guid groupId, Guid dashboardId)
        {
            return _client.SendAsync<ODataResponseList<Tile>>(HttpMethod.Get, "groups/" + groupId + "/dashboards/" + dashboardId + "/tiles");
        }
    }

    public class TilesOperations
    {
        private readonly PowerBIClient _client;
        internal TilesOperations(PowerBIClient client) { _client = client; }

        public Task<EmbedToken> GenerateTokenInGroupAsync(Guid groupId, Guid dashboardId, Guid tileId, GenerateTokenRequest request)
        {
            return _client.SendAsync<EmbedToken>(HttpMethod.Post, "groups/" + groupId + "/dashboards/" + dashboardId + "/tiles/" + tileId + "/GenerateToken", request);
        }
    }
}

namespace Microsoft.PowerBI.Api.Models
{
    public class ODataResponseList<T>
    {
        public IList<T> Value { get; set; }
    }

    /// <summary>
    /// Report keeps only Id and EmbedUrl; the library's model also carries the name, web URL and
    /// dataset ID, which are dropped here when the JSON is read.
    /// </summary>
    public class Report
    {
        public Guid Id { get; set; }
        public string EmbedUrl { get; set; }
    }

    public class Dashboard
    {
        public Guid Id { get; set; }
        public string EmbedUrl { get; set; }
    }

    public class Tile
    {
        public Guid Id { get; set; }
        public string EmbedUrl { get; set; }
    }

    /// <summary>
    /// EmbedToken here lacks the token ID that the library's model also has.
    /// </summary>
    public class EmbedToken
    {
        public string Token { get; set; }
        public DateTime Expiration { get; set; }
    }

    /// <summary>
    /// Only View is defined here; the library's enum also has Edit and Create.
    /// </summary>
    public enum TokenAccessLevel
    {
        View
    }

    /// <summary>
    /// This request carries only the access level; the library's request also takes a dataset ID, a
    /// save-as flag and identities.
    /// </summary>
    public class GenerateTokenRequest
    {
        public GenerateTokenRequest(TokenAccessLevel accessLevel)
        {
            AccessLevel = accessLevel;
        }

        public TokenAccessLevel AccessLevel { get; set; }
    }
}
