/*
 * Signs in to Azure AD with the username and password held on a CPowerBI instance, then uses the
 * resulting bearer token with the Power BI REST API to get an embed token for one item in the
 * workspace GroupId: the first report, the first dashboard, or the first tile of the first
 * dashboard. Each of the three Embed methods runs the same sequence: validate the stored settings
 * with GetWebConfigErrors, acquire an access token, open a PowerBIClient, pick the first item,
 * then request a view-level embed token. Problems detected along the way come back as a
 * CEmbedConfig carrying only ErrorMessage; exceptions from the sign-in or API calls are not caught
 * here. The settings are public properties, so callers may replace the constructor values before
 * calling any Embed method.
 */
using System;
using System.Configuration;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Microsoft.PowerBI.Api;
using Microsoft.PowerBI.Api.Models;
using Microsoft.Rest;

namespace Welravia.Library.Utils
{
    public class CPowerBI
    {
        /// <summary>
        /// Username and Password are sent together as a user-password credential, and
        /// GetWebConfigErrors rejects a null or empty value for either before any network call.
        /// </summary>
        public string Username { get; set; }
        public string Password { get; set; }
        public string AuthorityUrl { get; set; }
        public string ResourceUrl { get; set; }
        public string ClientId { get; set; }
        public string ApiUrl { get; set; }
        /// <summary>
        /// Every list and token call in this class is scoped to this one workspace id.
        /// </summary>
        public Guid GroupId { get; set; }

        /// <summary>
        /// Fills every setting with fixed values and reads no configuration file, so other values
        /// must be assigned through the setters after construction and before an Embed call.
        /// </summary>
        public CPowerBI()
        {
            AuthorityUrl = "https://login.windows.net/common/oauth2/authorize/";
            ResourceUrl = "https://analysis.windows.net/powerbi/api";
            ApiUrl = "https://api.powerbi.com/";

            // Kept as a string so that GetWebConfigErrors can check both that it is present and
            // that it parses as a GUID.
            ClientId = "00000000-0000-0000-0000-000000000000";
            GroupId = Guid.Parse("7db537bf-dccc-4c44-a83c-ac0c95d7d777");
            Username = "powerbi@company.example";
            Password = "YOUR_POWERBI_PASSWORD";
        }

        /// <summary>
        /// Returns the embed settings for the first report that GetReportsInGroup lists for
        /// GroupId, with no filtering, so the choice follows the order the service returns. Every
        /// early return sets only ErrorMessage, so callers must check it before reading EmbedToken
        /// or MinutesToExpiration.
        /// </summary>
        public CEmbedConfig EmbedReport()
        {
            // Validate whether all the required configurations are provided in web.config
            string configValidationResult = GetWebConfigErrors();
            if (configValidationResult != null)
            {
                return new CEmbedConfig
                {
                    ErrorMessage = configValidationResult
                };
            }

            // Create a user password cradentials.
            var credential = new UserPasswordCredential(Username, Password);

            // Authenticate using created credentials
            var authenticationContext = new AuthenticationContext(AuthorityUrl);
            // .Result blocks the calling thread until the token arrives, and any exception from
            // the request reaches the caller wrapped in an AggregateException rather than becoming
            // an ErrorMessage.
            AuthenticationResult authenticationResult = authenticationContext.AcquireTokenAsync(ResourceUrl, ClientId, credential).Result;

            if (authenticationResult == null)
            {
                return new CEmbedConfig
                {
                    ErrorMessage = "Authentication Failed."
                };
            }

            // Create a Power BI Client object. It will be used to call Power BI APIs.
            var tokenCredentials = new TokenCredentials(authenticationResult.AccessToken, "Bearer");

            // The client is disposed on every exit from this block, including the early error
            // returns inside it.
            using (var client = new PowerBIClient(new Uri(ApiUrl), tokenCredentials))
            {
                // Get a list of reports.
                var reports = client.Reports.GetReportsInGroup(GroupId);

                // No reports retrieved for the given workspace.
                if (reports.Value.Count() == 0)
                {
                    return new CEmbedConfig
                    {
                        ErrorMessage = "Group has no reports."
                    };
                }

                // The count check above guarantees an element here; with reports A, B and C listed
                // in that order, A is embedded.
                Report report = reports.Value.FirstOrDefault();

                // Generate Embed Token.
                var generateTokenRequestParameters = new GenerateTokenRequest(TokenAccessLevel.View);
                // The token covers only this report and is requested at View access level.
                var embedToken = client.Reports.GenerateTokenInGroup(GroupId, report.Id, generateTokenRequestParameters);

                if (embedToken == null)
                {
                    return new CEmbedConfig
                    {
                        ErrorMessage = "Failed to generate embed token."
                    };
                }

                // Generate Embed Configuration.
                var embedConfig = new CEmbedConfig()
                {
                    EmbedToken = embedToken,
                    EmbedUrl = report.EmbedUrl,
                    Id = report.Id.ToString()
                };

                return embedConfig;
            }
        }

        /// <summary>
        /// Follows the same steps as EmbedReport but works on dashboards: the first dashboard that
        /// GetDashboardsInGroup lists for GroupId is embedded, and its Id and EmbedUrl fill the
        /// result.
        /// </summary>
        public CEmbedConfig EmbedDashboard()
        {
            // Validate whether all the required configurations are provided in web.config
            string configValidationResult = GetWebConfigErrors();
            if (configValidationResult != null)
            {
                return new CEmbedConfig
                {
                    ErrorMessage = configValidationResult
                };
            }

            // Create a user password cradentials.
            var credential = new UserPasswordCredential(Username, Password);

            // Authenticate using created credentials
            var authenticationContext = new AuthenticationContext(AuthorityUrl);
            AuthenticationResult authenticationResult = authenticationContext.AcquireTokenAsync(ResourceUrl, ClientId, credential).Result;

            if (authenticationResult == null)
            {
                return new CEmbedConfig
                {
                    ErrorMessage = "Authentication Failed."
                };
            }

            // Create a Power BI Client object. It will be used to call Power BI APIs.
            var tokenCredentials = new TokenCredentials(authenticationResult.AccessToken, "Bearer");

            using (var client = new PowerBIClient(new Uri(ApiUrl), tokenCredentials))
            {
                // Get a list of dashboards.
                var dashboards = client.Dashboards.GetDashboardsInGroup(GroupId);

                // No dashboards retrieved for the given workspace.
                if (dashboards.Value.Count() == 0)
                {
                    return new CEmbedConfig
                    {
                        ErrorMessage = "Group has no dashboards."
                    };
                }

                // The count check above guarantees this is not null when its Id is used next.
                Dashboard dashboard = dashboards.Value.FirstOrDefault();

                // Generate Embed Token.
                var generateTokenRequestParameters = new GenerateTokenRequest(TokenAccessLevel.View);
                var embedToken = client.Dashboards.GenerateTokenInGroup(GroupId, dashboard.Id, generateTokenRequestParameters);

                if (embedToken == null)
                {
                    return new CEmbedConfig
                    {
                        ErrorMessage = "Failed to generate embed token."
                    };
                }

                // Generate Embed Configuration.
                var embedConfig = new CEmbedConfig()
                {
                    EmbedToken = embedToken,
                    EmbedUrl = dashboard.EmbedUrl,
                    Id = dashboard.Id.ToString()
                };

                return embedConfig;
            }
        }

        /// <summary>
        /// The only asynchronous variant: it awaits each call instead of blocking, so exceptions
        /// arrive unwrapped through the returned task. It embeds the first tile of the first
        /// dashboard in GroupId and also fills DashboardId, because the tile is addressed inside
        /// its dashboard and the token call below takes both ids.
        /// </summary>
        public async Task<CEmbedConfig> EmbedTile()
        {
            // Validate whether all the required configurations are provided in web.config
            string configValidationResult = GetWebConfigErrors();
            if (configValidationResult != null)
            {
                return new CEmbedConfig
                {
                    ErrorMessage = configValidationResult
                };
            }

            // Create a user password cradentials.
            var credential = new UserPasswordCredential(Username, Password);

            // Authenticate using created credentials
            var authenticationContext = new AuthenticationContext(AuthorityUrl);
            AuthenticationResult authenticationResult = await authenticationContext.AcquireTokenAsync(ResourceUrl, ClientId, credential);

            if (authenticationResult == null)
            {
                return new CEmbedConfig
                {
                    ErrorMessage = "Authentication Failed."
                };
            }

            // Create a Power BI Client object. It will be used to call Power BI APIs.
            var tokenCredentials = new TokenCredentials(authenticationResult.AccessToken, "Bearer");

            using (var client = new PowerBIClient(new Uri(ApiUrl), tokenCredentials))
            {
                #region Get Dashboard Details

                // Get a list of dashboards.
                var dashboards = await client.Dashboards.GetDashboardsInGroupAsync(GroupId);

                // No dashboards retrieved for the given workspace.
                if (dashboards.Value.Count() == 0)
                {
                    return new CEmbedConfig
                    {
                        ErrorMessage = "Group has no dashboards."
                    };
                }

                Dashboard dashboard = dashboards.Value.FirstOrDefault();

                #endregion

                // Get a list of tiles.
                var tiles = await client.Dashboards.GetTilesInGroupAsync(GroupId, dashboard.Id);

                // An empty tile list leaves tile null, which the next check turns into an error
                // result; only the first dashboard is examined, so tiles on later dashboards are
                // never considered.
                Tile tile = tiles.Value.FirstOrDefault();

                // No tiles on the first dashboard.
                if (tile == null)
                {
                    return new CEmbedConfig
                    {
                        ErrorMessage = "Dashboard has no tiles."
                    };
                }

                // Generate Embed Token.
                var generateTokenRequestParameters = new GenerateTokenRequest(TokenAccessLevel.View);
                // Tile tokens need the workspace, dashboard and tile ids together.
                var embedToken = await client.Tiles.GenerateTokenInGroupAsync(GroupId, dashboard.Id, tile.Id, generateTokenRequestParameters);

                if (embedToken == null)
                {
                    return new CEmbedConfig
                    {
                        ErrorMessage = "Failed to generate embed token."
                    };
                }

                // Generate Embed Configuration.
                var embedConfig = new CEmbedConfig()
                {
                    EmbedToken = embedToken,
                    EmbedUrl = tile.EmbedUrl,
                    Id = tile.Id.ToString(),
                    DashboardId = dashboard.Id.ToString()
                };

                return embedConfig;
            }
        }

        /// <summary>
        /// Checks the current property values in a fixed order (ClientId, GroupId, Username,
        /// Password) and returns the message for the first failing check, or null when all pass;
        /// with both ClientId and Password empty, only the ClientId message is returned.
        /// </summary>
        private string GetWebConfigErrors()
        {
            // Throwaway out target for TryParse, shared by both GUID checks.
            Guid result;

            // Client Id must be provided in web.config
            if (string.IsNullOrEmpty(ClientId))
            {
                return "ClientId is empty. please register your application as Native app in https://dev.powerbi.com/apps and fill client Id in web.config.";
            }

            // Client Id should have valid GUID
            if (!Guid.TryParse(ClientId, out result))
            {
                // A ClientId that is present but malformed, such as "abc", lands here.
                return "ClientId must be a Guid object. please register your application as Native app in https://dev.powerbi.com/apps and fill client Id in web.config.";
            }

            // Group Id must be provided in web.config
            if (string.IsNullOrEmpty(GroupId.ToString()))
            {
                return "GroupId is empty. Please select a group you own and fill its Id in web.config";
            }

            // Group Id should have valid GUID
            if (!Guid.TryParse(GroupId.ToString(), out result))
            {
                return "GroupId must be a Guid object. Please select a group you own and fill its Id in web.config";
            }

            // Username must be provided in web.config
            if (string.IsNullOrEmpty(Username))
            {
                return "Username is empty. Please fill Power BI username in web.config";
            }

            // Password must be provided in web.config
            if (string.IsNullOrEmpty(Password))
            {
                return "Password is empty. Please fill password of Power BI username in web.config";
            }

            return null;
        }
    }

    /// <summary>
    /// Result carrier for all three Embed methods: either the success fields (Id, EmbedUrl,
    /// EmbedToken and, for tiles, DashboardId) are set, or only ErrorMessage is; no code here sets
    /// both.
    /// </summary>
    public class CEmbedConfig
    {
        public string Id { get; set; }
        public string EmbedUrl { get; set; }
        public EmbedToken EmbedToken { get; set; }
        /// <summary>
        /// Computed on each read from the token's Expiration minus the current UTC time, and the
        /// int cast truncates toward zero: 59.8 minutes left gives 59, and an expired token gives
        /// zero or a negative number. Reading it on an error result, where EmbedToken is null,
        /// throws NullReferenceException.
        /// </summary>
        public int MinutesToExpiration
        {
            get
            {
                return (int)(EmbedToken.Expiration - DateTime.UtcNow).TotalMinutes;
            }
        }

        /// <summary>
        /// Only code in this assembly can set it; outside callers can only read it.
        /// </summary>
        public string ErrorMessage { get; internal set; }

        /// <summary>
        /// Set only by EmbedTile, so it stays null on report and dashboard results.
        /// </summary>
        public string DashboardId { get; set; }
    }
}
