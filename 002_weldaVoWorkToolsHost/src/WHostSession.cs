/*
 * Holds one OAuth2 sign-in against a work server. Connect gets a code, trades it through Token,
 * then fills the user details from a call made with the new token. AuthToken, refreshToken and
 * expiry are the shared state: Token sets all three, RenewAuthToken replaces them from the refresh
 * token, and Disconnect clears the tokens. Every request goes through Send and every JSON answer
 * through Json.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Web;
using System.Web.Script.Serialization;

namespace weldaVo.Work.Tools.Host
{
    /// <summary>
    /// OAuth2 session: the sign-in page grants a code at the server's authorize endpoint, the code
    /// is exchanged at the token endpoint and the user is read from {server}/api.
    /// </summary>
    internal class WHostSession : IWHostSession2
    {
        private const string RedirectUri = "http://localhost/";
        private readonly string serverUrl;
        private readonly string clientId;
        private string refreshToken;
        private DateTime expiry = DateTime.MinValue;

        public WHostSession(string serverUrl, string clientId)
        {
            this.serverUrl = serverUrl.TrimEnd('/');
            this.clientId = clientId ?? "";
        }

        public string AuthToken { get; private set; }
        public string CustomerRestEndPoint { get; private set; }
        public string UserId { get; private set; }
        public string UserEmail { get; private set; }
        public string PreferredLibrary { get; private set; }
        public string LastError { get; private set; } = "";

        /// <summary>
        /// Turns false by itself once expiry passes, without any call. Because expiry starts at
        /// DateTime.MinValue, it is false before the first token arrives.
        /// </summary>
        public bool Connected { get { return AuthToken != null && DateTime.Now < expiry; } }

        public bool IsServerReachable
        {
            get
            {
                try
                {
                    using (Send("GET", serverUrl + "/api", null)) { }
                    return true;
                }
                catch (WebException ex)
                {
                    LastError = ex.Message;
                    // A WebException that carries a response means the server answered with an
                    // error status, which still counts as reachable. Only a failure with no
                    // response at all gives false.
                    return ex.Response != null;
                }
            }
        }

        public bool Connect()
        {
            try
            {
                // A fresh 32-hex-digit value is made for each attempt. The redirect must echo it
                // back, or the answer is rejected below.
                string state = Guid.NewGuid().ToString("N");
                string code;
                // Send turns off automatic redirects, so this response is the redirect itself, and
                // its Location header carries state and code.
                using (HttpWebResponse signIn = Send("GET", serverUrl + "/auth/oauth2/authorize?response_type=code&client_id=" + HttpUtility.UrlEncode(clientId)
                    + "&redirect_uri=" + HttpUtility.UrlEncode(RedirectUri) + "&state=" + state, null))
                {
                    var query = HttpUtility.ParseQueryString(new Uri(signIn.Headers["Location"]).Query);
                    if (query["state"] != state) throw new InvalidOperationException("The sign-in answer does not match its request");
                    code = query["code"];
                }
                Token("grant_type=authorization_code&code=" + HttpUtility.UrlEncode(code) + "&redirect_uri=" + HttpUtility.UrlEncode(RedirectUri));
                // Json disposes the response. A missing key or an unexpected shape throws and ends
                // in the catch below.
                var data = (Dictionary<string, object>)Json(Send("GET", serverUrl + "/api", AuthToken))["data"];
                var user = (Dictionary<string, object>)data["user"];
                UserId = Convert.ToString(user["id"]);
                UserEmail = Convert.ToString(user["email"]);
                CustomerRestEndPoint = serverUrl + "/api/v2/customers/" + user["customer_id"];
                PreferredLibrary = Convert.ToString(((Dictionary<string, object>)data["work"])["preferred_library"]);
                return true;
            }
            catch (Exception ex)
            {
                LastError = ex.Message;
                // Clearing the token makes Connected false after any failed step, even when Token
                // had already succeeded.
                AuthToken = null;
                return false;
            }
        }

        public void RenewAuthToken()
        {
            try
            {
                // On failure the earlier token and expiry stay as they were, and only LastError
                // records the reason.
                Token("grant_type=refresh_token&refresh_token=" + HttpUtility.UrlEncode(refreshToken));
            }
            catch (Exception ex)
            {
                LastError = ex.Message;
            }
        }

        public void Disconnect()
        {
            AuthToken = null;
            refreshToken = null;
        }

        public void Dispose()
        {
            Disconnect();
        }

        private void Token(string body)
        {
            // client_id is appended to the body of every token request, for both the
            // authorization-code and refresh grants.
            var token = Json(Send("POST", serverUrl + "/auth/oauth2/token", null, body + "&client_id=" + HttpUtility.UrlEncode(clientId)));
            AuthToken = Convert.ToString(token["access_token"]);
            refreshToken = Convert.ToString(token["refresh_token"]);
            // expires_in is in seconds, so 3600 received at 10:00 makes Connected false from
            // 11:00.
            expiry = DateTime.Now.AddSeconds(Convert.ToDouble(token["expires_in"]));
        }

        private static HttpWebResponse Send(string method, string url, string token, string form = null)
        {
            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = method;
            request.AllowAutoRedirect = false;
            request.Accept = "application/json";
            if (token != null) request.Headers["X-Auth-Token"] = token;
            if (form != null)
            {
                byte[] bytes = Encoding.ASCII.GetBytes(form);
                request.ContentType = "application/x-www-form-urlencoded";
                // ContentLength must be set before GetRequestStream is called on the next line.
                request.ContentLength = bytes.Length;
                using (Stream s = request.GetRequestStream()) s.Write(bytes, 0, bytes.Length);
            }
            return (HttpWebResponse)request.GetResponse();
        }

        private static Dictionary<string, object> Json(HttpWebResponse response)
        {
            // The using disposes the response that was passed in, so a caller cannot read it again
            // afterwards.
            using (response)
            using (var reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                return new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(reader.ReadToEnd());
        }
    }
}
