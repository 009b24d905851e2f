// Stand-in for the Azure AD sign-in library (Microsoft.IdentityModel.Clients.ActiveDirectory). The real
// one accepts only an https authority and checks it with Microsoft's sign-in hosts, which can't be
// reached from here. It holds only what CPowerBI calls, and signs in for real with the OAuth2 password
// grant at the token endpoint of the authority it is given.
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace Microsoft.IdentityModel.Clients.ActiveDirectory
{
    public class UserPasswordCredential
    {
        public UserPasswordCredential(string userName, string password)
        {
            UserName = userName;
            Password = password;
        }

        public string UserName { get; }
        public string Password { get; }
    }

    public class AuthenticationResult
    {
        public string AccessToken { get; internal set; }
    }

    public class AuthenticationContext
    {
        private readonly string _authority;

        public AuthenticationContext(string authority)
        {
            _authority = authority;
        }

        /// <summary>
        /// The authority up to "oauth2/", else the authority with a trailing "/", then "oauth2/token".
        /// </summary>
        private string TokenEndpoint()
        {
            int at = _authority.IndexOf("oauth2/", StringComparison.OrdinalIgnoreCase);
            return (at >= 0 ? _authority.Substring(0, at) : _authority.TrimEnd('/') + "/") + "oauth2/token";
        }

        public async Task<AuthenticationResult> AcquireTokenAsync(string resource, string clientId, UserPasswordCredential userCredential)
        {
            var form = new FormUrlEncodedContent(new Dictionary<string, string>
            {
                { "grant_type", "password" },
                { "resource", resource },
                { "client_id", clientId },
                { "username", userCredential.UserName },
                { "password", userCredential.Password }
            });
            using (var http = new HttpClient())
            {
                HttpResponseMessage response = await http.PostAsync(TokenEndpoint(), form).ConfigureAwait(false);
                string text = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                if (!response.IsSuccessStatusCode)
                    throw new HttpRequestException("Sign-in failed with status " + (int)response.StatusCode + " " + response.StatusCode + ": " + text);
                return new AuthenticationResult { AccessToken = (string)JObject.Parse(text)["access_token"] };
            }
        }
    }
}
