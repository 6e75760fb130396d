using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BRIRENEX.Cloud.Base;

namespace BRIRENEX.Cloud.Authentication
{
    public enum OAuthVersion
    {
        V1,
        V2
    }

    /// <summary>
    /// The step of the OAuth flow a parameter belongs to.
    /// </summary>
    public enum OAuthRequestSteps
    {
        Authentication,
        GetAuthTokens,
        AuthenticationHeaderRequest
    }

    [Flags]
    public enum OAuthRenderLocation
    {
        None = 0,
        QueryString = 1,
        Content = 2,
        Header = 4
    }

    public enum OAuthInitParamType
    {
        VALUE
    }

    public enum UrlEncodingType
    {
        Auto,
        None
    }

    public delegate void OAuthHandlerEvent(object sender, string url, ref bool handled);

    /// <summary>
    /// The key and secret the service issued to the application.
    /// </summary>
    public class OAuthApplication
    {
        public string Key { get; set; }

        public string Secret { get; set; }
    }

    public class ScopeCollection : List<string>
    {
        private string _scopeSeparator = " ";

        /// <summary>
        /// How the space between the scopes of {SCOPETEXT} is written in an encoded query (Google
        /// takes "+").
        /// </summary>
        public string ScopeSeparator
        {
            get { return _scopeSeparator; }
            set { _scopeSeparator = value; }
        }
    }

    /// <summary>
    /// A parameter of one OAuth step. Value may hold placeholders: {APPLICATION_KEY},
    /// {APPLICATION_SECRET}, {CALLBACKURL}, {SCOPETEXT}, and {VALUE:name} or {name} for a value
    /// the flow obtained (code, access_token, ...).
    /// </summary>
    public class OAuthInitParam
    {
        public OAuthInitParam(string prefix, string value, OAuthRequestSteps step, OAuthRenderLocation location, UrlEncodingType encoding = UrlEncodingType.Auto)
        {
            Value = value;
            Step = step;
            Location = location;
            Encoding = encoding;
        }

        public OAuthInitParam(OAuthInitParamType type, string value, OAuthRequestSteps step, OAuthRenderLocation location, UrlEncodingType encoding)
            : this("", value, step, location, encoding)
        {
        }

        public string Value { get; set; }
        public OAuthRequestSteps Step { get; set; }
        public OAuthRenderLocation Location { get; set; }
        public UrlEncodingType Encoding { get; set; }
    }

    public class OAuthInitParamCollection : List<KeyValuePair<string, OAuthInitParam>>
    {
        public void Add(string name, OAuthInitParam param)
        {
            Add(new KeyValuePair<string, OAuthInitParam>(name, param));
        }
    }

    /// <summary>
    /// OAuth 2 authenticator. Signing in needs either stored tokens (SetTokens, Values) or the
    /// authorization code the user got from the authorization page (Values["code"]); the code is
    /// exchanged for tokens by the BeforeGetAuthTokens handler of the service. Every request then
    /// carries the AuthenticationHeaderRequest parameters in its query string or headers.
    /// </summary>
    public class OAuth : AuthenticationBase
    {
        private readonly OAuthInitParamCollection _params;
        private readonly ScopeCollection _scopes;

        public OAuth(CloudBase parent, OAuthVersion version, OAuthInitParamCollection initParams, ScopeCollection scopes)
            : base(parent)
        {
            Version = version;
            _params = initParams ?? new OAuthInitParamCollection();
            _scopes = scopes ?? new ScopeCollection();
            _authenticationType = AuthenticationType.OAuth;
            OAuthApplication = new OAuthApplication();
            Values = new Dictionary<string, string>();
        }

        public OAuthVersion Version { get; }

        public OAuthApplication OAuthApplication { get; set; }

        public string CallBackUrl { get; set; }

        public string AuthorizationUrl { get; set; }

        public string EncryptionKey { get; set; }

        public Dictionary<string, string> Values { get; }

        public event OAuthHandlerEvent BeforeGetAuthTokens;

        public string GetValues(string name)
        {
            string value;
            return Values.TryGetValue(name, out value) ? value : "";
        }

        /// <summary>
        /// The obtained values (tokens) as query text, to be stored and given back to SetTokens.
        /// </summary>
        public string GetTokens()
        {
            return string.Join("&", Values.Select(v => Uri.EscapeDataString(v.Key) + "=" + Uri.EscapeDataString(v.Value ?? "")));
        }

        public void SetTokens(string tokens)
        {
            Values.Clear();
            foreach (string pair in (tokens ?? "").Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string[] parts = pair.Split(new[] { '=' }, 2);
                Values[Uri.UnescapeDataString(parts[0])] = parts.Length > 1 ? Uri.UnescapeDataString(parts[1]) : "";
            }
            _usingTokens = !string.IsNullOrEmpty(GetValues("access_token"));
        }

        public override string AuthorizationText
        {
            get { return "Bearer " + GetValues("access_token"); }
        }

        private string Render(string value)
        {
            value = (value ?? "").Replace("{APPLICATION_KEY}", OAuthApplication.Key)
                .Replace("{APPLICATION_SECRET}", OAuthApplication.Secret)
                .Replace("{CALLBACKURL}", CallBackUrl)
                .Replace("{SCOPETEXT}", string.Join(" ", _scopes));
            int start;
            while ((start = value.IndexOf('{')) >= 0 && value.IndexOf('}', start) > start)
            {
                int end = value.IndexOf('}', start);
                string name = value.Substring(start + 1, end - start - 1);
                if (name.StartsWith("VALUE:")) name = name.Substring(6);
                value = value.Substring(0, start) + GetValues(name) + value.Substring(end + 1);
            }
            return value;
        }

        /// <summary>
        /// The parameters of a step (first one of a name wins), rendered.
        /// </summary>
        private IEnumerable<KeyValuePair<string, OAuthInitParam>> StepParams(OAuthRequestSteps step)
        {
            return _params.Where(p => p.Value.Step == step).GroupBy(p => p.Key).Select(g => g.First());
        }

        private string QueryText(OAuthRequestSteps step)
        {
            return string.Join("&", StepParams(step).Select(p => p.Key + "=" + Encode(Render(p.Value.Value), p.Value.Encoding)));
        }

        private string Encode(string value, UrlEncodingType encoding)
        {
            return encoding == UrlEncodingType.Auto ? Uri.EscapeDataString(value).Replace("%20", _scopes.ScopeSeparator == "+" ? "+" : "%20") : value;
        }

        /// <summary>
        /// The page where the user allows access and gets the authorization code.
        /// </summary>
        public string AuthorizationRequestUrl
        {
            get { return AuthorizationUrl + "?" + QueryText(OAuthRequestSteps.Authentication); }
        }

        protected override bool CheckForAuthentication()
        {
            if (string.IsNullOrEmpty(GetValues("access_token")))
            {
                if (string.IsNullOrEmpty(GetValues("code")))
                    throw new OAuthException("Authorization required: open " + AuthorizationRequestUrl +
                                             " and put the code it returns into Values[\"code\"].");
                bool handled = false;
                BeforeGetAuthTokens?.Invoke(this, "?" + QueryText(OAuthRequestSteps.GetAuthTokens), ref handled);
                if (!handled || string.IsNullOrEmpty(GetValues("access_token")))
                    throw new OAuthException("No access token was obtained.");
            }
            _usingTokens = true;
            return DoLogin();
        }

        protected override void DoRequestAuthentication(string method, ref string url, ref Stream source, Stream responseContent, ref HttpRequestInfo httpRequestInfo)
        {
            base.DoRequestAuthentication(method, ref url, ref source, responseContent, ref httpRequestInfo);
            foreach (KeyValuePair<string, OAuthInitParam> p in StepParams(OAuthRequestSteps.AuthenticationHeaderRequest))
            {
                string value = Render(p.Value.Value);
                if ((p.Value.Location & OAuthRenderLocation.Header) != 0)
                    httpRequestInfo.Headers[p.Key] = value;
                else if ((p.Value.Location & OAuthRenderLocation.QueryString) != 0)
                    url += (url.IndexOf('?') < 0 ? "?" : "&") + p.Key + "=" + Encode(value, p.Value.Encoding);
            }
        }
    }
}
