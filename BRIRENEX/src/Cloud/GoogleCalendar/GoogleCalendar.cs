/*
 * Talks to the Google Calendar REST API over OAuth 2. The constructor declares which parameters go
 * into each OAuth step, and this class does the token exchange and refresh itself by posting form
 * data to the token endpoint. Opening authenticates, marks the component active and loads the
 * user's calendar list into Calendars. GetCalendar fetches one calendar's events with optional
 * filters and caches the result in Calendar, while Add and Update send an Event as JSON built by
 * GetCalendarData. API error bodies are parsed and rethrown as CloudWebException carrying the
 * API's message.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using BRIRENEX.Cloud.Authentication;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Cloud.GoogleDrive;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.GoogleCalendar
{
    [DesignTimeVisible(true)]
    [ToolboxBitmap(typeof(GoogleCalendar))]
    public class GoogleCalendar : CloudOAuthBase
    {
        /// <summary>
        /// Root of every API call; paths such as /calendar/v3/... are appended by plain
        /// concatenation.
        /// </summary>
        private readonly string APIBase = "https://www.googleapis.com";

        public GoogleCalendar()
        {
            var aScope = new ScopeCollection
                {
                    "https://www.googleapis.com/auth/userinfo.email",
                    "https://www.googleapis.com/auth/userinfo.profile",
                    "https://www.googleapis.com/auth/plus.me",
                    "https://www.googleapis.com/auth/calendar"
                };
            // The separator is "+", which form encoding reads as a space between scopes.
            aScope.ScopeSeparator = "+";

            // Each parameter names the OAuth step it belongs to: Authentication for the consent
            // URL, GetAuthTokens for the code exchange, and AuthenticationHeaderRequest for later
            // calls. One name can appear under several steps, as client_id and redirect_uri do.
            // Values in braces are templates, not literal text.
            var inParams = new OAuthInitParamCollection();
            inParams.Add("client_id", new OAuthInitParam("", "{APPLICATION_KEY}", OAuthRequestSteps.Authentication,
                                                               OAuthRenderLocation.QueryString | OAuthRenderLocation.Content,
                                                               UrlEncodingType.Auto));
            inParams.Add("redirect_uri", new OAuthInitParam("", "{CALLBACKURL}", OAuthRequestSteps.Authentication,
                                                                 OAuthRenderLocation.QueryString |
                                                                 OAuthRenderLocation.Content, UrlEncodingType.Auto));
            inParams.Add("response_type", new OAuthInitParam("", "code", OAuthRequestSteps.Authentication,
                                                                   OAuthRenderLocation.QueryString |
                                                                   OAuthRenderLocation.Content, UrlEncodingType.Auto));
            inParams.Add("state", new OAuthInitParam("", "profile", OAuthRequestSteps.Authentication,
                                                               OAuthRenderLocation.QueryString |
                                                               OAuthRenderLocation.Content, UrlEncodingType.Auto));
            // approval_prompt=force together with access_type=offline asks Google to show consent
            // again and to return a refresh token, which InternalRefreshAccess later depends on.
            inParams.Add("approval_prompt", new OAuthInitParam("", "force", OAuthRequestSteps.Authentication,
                                                                         OAuthRenderLocation.QueryString |
                                                                         OAuthRenderLocation.Content,
                                                                         UrlEncodingType.Auto));
            inParams.Add("access_type", new OAuthInitParam("", "offline", OAuthRequestSteps.Authentication,
                                                                     OAuthRenderLocation.QueryString |
                                                                     OAuthRenderLocation.Content, UrlEncodingType.Auto));
            inParams.Add("hl", new OAuthInitParam("", "en", OAuthRequestSteps.Authentication,
                                                                     OAuthRenderLocation.QueryString |
                                                                     OAuthRenderLocation.Content, UrlEncodingType.Auto));
            inParams.Add("scope", new OAuthInitParam("", "{SCOPETEXT}", OAuthRequestSteps.Authentication,
                                                               OAuthRenderLocation.QueryString |
                                                               OAuthRenderLocation.Content, UrlEncodingType.Auto));

            // The code comes from the authorization redirect, and grant_type authorization_code
            // exchanges it for tokens.
            inParams.Add("code", new OAuthInitParam("", "{VALUE:code}", OAuthRequestSteps.GetAuthTokens,
                                                              OAuthRenderLocation.QueryString |
                                                              OAuthRenderLocation.Content, UrlEncodingType.Auto));
            inParams.Add("client_id", new OAuthInitParam("", "{APPLICATION_KEY}", OAuthRequestSteps.GetAuthTokens,
                                                               OAuthRenderLocation.QueryString |
                                                               OAuthRenderLocation.Content, UrlEncodingType.Auto));
            inParams.Add("client_secret", new OAuthInitParam("", "{APPLICATION_SECRET}",
                                                                       OAuthRequestSteps.GetAuthTokens,
                                                                       OAuthRenderLocation.QueryString |
                                                                       OAuthRenderLocation.Content,
                                                                       UrlEncodingType.Auto));
            inParams.Add("redirect_uri", new OAuthInitParam("", "{CALLBACKURL}", OAuthRequestSteps.GetAuthTokens,
                                                                  OAuthRenderLocation.QueryString |
                                                                  OAuthRenderLocation.Content, UrlEncodingType.Auto));
            inParams.Add("grant_type", new OAuthInitParam("", "authorization_code", OAuthRequestSteps.GetAuthTokens,
                                                                    OAuthRenderLocation.QueryString |
                                                                    OAuthRenderLocation.Content, UrlEncodingType.Auto));

            inParams.Add("access_token", new OAuthInitParam("", "{VALUE:access_token}",
                                                                       OAuthRequestSteps.AuthenticationHeaderRequest,
                                                                       OAuthRenderLocation.QueryString |
                                                                       OAuthRenderLocation.Content,
                                                                       UrlEncodingType.Auto));

            inParams.Add("key", new OAuthInitParam("", "{APPLICATION_KEY}",
                                                                 OAuthRequestSteps.AuthenticationHeaderRequest,
                                                                 OAuthRenderLocation.QueryString |
                                                                 OAuthRenderLocation.Content, UrlEncodingType.Auto));

            inParams.Add("access_token", new OAuthInitParam("", "{access_token}",
                                                                       OAuthRequestSteps.AuthenticationHeaderRequest,
                                                                       OAuthRenderLocation.QueryString |
                                                                       OAuthRenderLocation.Content,
                                                                       UrlEncodingType.Auto));

            // Sets up the V2 flow with the parameters and scopes above; the loopback callback URL
            // receives the redirect that carries the code.
            _authenticator = new OAuth(this, OAuthVersion.V2, inParams, aScope);
            Authenticator.CallBackUrl = "http://127.0.0.1/";
            Authenticator.AuthorizationUrl = "https://accounts.google.com/o/oauth2/auth";

            // With this handler hooked, InternalBeforeGetOAuth performs the code exchange itself
            // and marks it handled.
            Authenticator.BeforeGetAuthTokens += InternalBeforeGetOAuth;
        }

        /// <summary>
        /// Set by GetCalendars() and cleared by ReloadAll, so it is null before opening and after
        /// Close.
        /// </summary>
        [Browsable(false)]
        public List<Item> Calendars { get; private set; }

        /// <summary>
        /// Holds the last result of GetCalendar and is replaced on each successful call.
        /// </summary>
        [Browsable(false)]
        public Calendar Calendar { get; private set; }

        #region Internal methods

        /// <summary>
        /// Exchanges the stored refresh token for a new access token. Authorization is suppressed
        /// on this request so the expired token isn't sent. Only the access token, token type, id
        /// token and lifetime are overwritten, so the refresh token is kept. Any exception, from
        /// the network or from parsing, gives false instead of propagating.
        /// </summary>
        protected override bool InternalRefreshAccess()
        {
            try
            {
                var args = new RequestParameters();
                args["client_id"] = Authenticator.OAuthApplication.Key;
                args["client_secret"] = Authenticator.OAuthApplication.Secret;
                args["refresh_token"] = Authenticator.GetValues("refresh_token");
                args["grant_type"] = "refresh_token";

                var resp = JsonComponentUtil.LoadFromJson<OAuthToken>(Post("https://accounts.google.com/o/oauth2/token",
                                                                           args.Text,
                                                                           new HttpRequestInfo
                                                                           {
                                                                               DontSendAuthorization = true,
                                                                               ContentType = "application/x-www-form-urlencoded"
                                                                           }), this);
                this.Authenticator.Values["access_token"] = resp.AccessToken;
                this.Authenticator.Values["token_Type"] = resp.TokenType;
                this.Authenticator.Values["id_token"] = resp.IdToken;
                this.Authenticator.Values["expires_in"] = resp.ExpiresIn.ToString();
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Replaces the authenticator's own token request: the first character of url is dropped
        /// and the rest is posted as the form body. All five token values, including the refresh
        /// token, are stored on the sending OAuth object. handled is set so the authenticator does
        /// not repeat the request, and errors propagate because nothing is caught here.
        /// </summary>
        protected void InternalBeforeGetOAuth(object sender, string url, ref bool handled)
        {
            var resp = JsonComponentUtil.LoadFromJson<OAuthToken>(Post("https://accounts.google.com/o/oauth2/token",
                                                                       url.Substring(1),
                                                                       new HttpRequestInfo
                                                                       {
                                                                           DontSendAuthorization = true,
                                                                           ContentType = "application/x-www-form-urlencoded"
                                                                       }), this);
            ((OAuth)sender).Values["access_token"] = resp.AccessToken;
            ((OAuth)sender).Values["refresh_token"] = resp.RefreshToken;
            ((OAuth)sender).Values["token_Type"] = resp.TokenType;
            ((OAuth)sender).Values["id_token"] = resp.IdToken;
            ((OAuth)sender).Values["expires_in"] = resp.ExpiresIn.ToString();
            handled = true;
        }

        #endregion

        /// <summary>
        /// A null or empty userId becomes "me". RequiredActiveState is checked after the GET
        /// returns, and the parsed wrapper gets this component as parent when it supports one.
        /// </summary>
        public List<Item> GetCalendars(string userId)
        {
            if (string.IsNullOrEmpty(userId)) userId = "me";
            var content = Get(APIBase + "/calendar/v3/users/" + userId + "/calendarList");
            RequiredActiveState();
            var calendars = JsonComponentUtil.LoadFromJson<GoogleCalendars>(content);
            SetParentFor(calendars, this);
            return calendars.Calendars;
        }

        /// <summary>
        /// Same as GetCalendars("me"), but the list is also cached in Calendars.
        /// </summary>
        public List<Item> GetCalendars()
        {
            Calendars = GetCalendars("me");
            return Calendars;
        }

        /// <summary>
        /// The event's CalendarID and Id go into the path as they are; events read through
        /// GetCalendar already hold a URL-encoded CalendarID.
        /// </summary>
        public void DeleteEvent(Event calendarEvent)
        {
            Delete(APIBase + "/calendar/v3/calendars/" + calendarEvent.CalendarID + "/events/" + calendarEvent.Id, "");
        }

        /// <summary>
        /// In these overloads DateTime.MinValue means "not set", so each shorter form leaves those
        /// filters out.
        /// </summary>
        public Calendar GetCalendar(string calendarId, int maxResults)
        {
            return GetCalendar(calendarId, DateTime.MinValue, DateTime.MinValue, DateTime.MinValue, maxResults);
        }

        public Calendar GetCalendar(string calendarId, DateTime changedSince, int maxResults)
        {
            return GetCalendar(calendarId, DateTime.MinValue, DateTime.MinValue, changedSince, maxResults);
        }

        public Calendar GetCalendar(string calendarId, DateTime startDate, DateTime endDate, int maxResults)
        {
            return GetCalendar(calendarId, startDate, endDate, DateTime.MinValue, maxResults);
        }

        /// <summary>
        /// Builds the events URL with recurring events expanded and ordered by start time. Example:
        /// maxResults 50 with only changedSince set gives
        /// ...?singleEvents=True&amp;orderBy=startTime&amp;maxResults=50&amp;updatedMin=&lt;encoded
        /// time&gt;. The time window is added only when both startDate and endDate are set; either
        /// one alone is ignored.
        /// </summary>
        public Calendar GetCalendar(string calendarId, DateTime startDate, DateTime endDate, DateTime changedSince,
                                    int maxResults)
        {
            // The id is encoded once here, and this encoded form is what each event receives as
            // its CalendarID.
            calendarId = Tools.UrlEncode(calendarId);
            var url = APIBase + "/calendar/v3/calendars/" + calendarId + "/events";
            url += "?singleEvents=True&orderBy=startTime&maxResults=" + maxResults.ToString();

            if (changedSince != DateTime.MinValue)
            {
                url += "&updatedMin=" + Tools.UrlEncode(BRIRENEXBase.DateTimeToWL(changedSince));
            }

            if (startDate != DateTime.MinValue && endDate != DateTime.MinValue)
            {
                url += "&timeMin=" + Tools.UrlEncode(BRIRENEXBase.DateTimeToWL(startDate)) + "&timeMax=" +
                       Tools.UrlEncode(BRIRENEXBase.DateTimeToWL(endDate));
            }

            // On success the parsed calendar replaces Calendar, and every event is stamped with
            // the calendar id that Update and DeleteEvent later put in their URLs.
            try
            {
                var content = Get(url);
                RequiredActiveState();
                var calendar = JsonComponentUtil.LoadFromJson<Calendar>(content);
                SetParentFor(calendar, this);
                this.Calendar = calendar;
                foreach (var calendarEvent in this.Calendar.Events)
                {
                    calendarEvent.CalendarID = calendarId;
                }
                return calendar;
            }
            catch (CloudWebException ex)
            {
                //read the error response
                var errorResponse = JsonComponentUtil.LoadFromJson<GoogleApiErrorResponse>(ex.Response);
                throw new CloudWebException(errorResponse.Error.Message);
            }
        }

        /// <summary>
        /// The cached lists are dropped before the base closes the connection.
        /// </summary>
        public override void Close()
        {
            ReloadAll();
            base.Close();
        }

        public void ReloadAll()
        {
            Calendars = null;
            Calendar = null;
        }

        public override void Sync()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Only clears the cached calendars and events; nothing is fetched until GetCalendars or
        /// GetCalendar is called again.
        /// </summary>
        public override void Refresh()
        {
            ReloadAll();
        }

        /// <summary>
        /// If OnBeforeOpen returns true, the open reports success without authenticating or loading
        /// calendars. Otherwise, once base.OpenInit succeeds, the component is marked active before
        /// GetCalendars runs.
        /// </summary>
        protected override bool OpenInit()
        {
            if (OnBeforeOpen()) return true;

            if (base.OpenInit())
            {
                _active = true;

                GetCalendars();

                OnAfterOpen();
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns early when CantOpen is set or the component is already active; EndOpen runs in
        /// finally on every path out of the try block.
        /// </summary>
        public override void Open()
        {
            try
            {
                if (CantOpen) return;

                BeginOpen();

                if (Active) return;

                if (OpenInit())
                {
                    _active = true;

                    GetCalendars();
                }
            }
            finally
            {
                EndOpen();
            }
        }

        #region Insert / Update events

        /// <summary>
        /// The Authorization header carries the access_token value as stored, and the body type is
        /// JSON; Add and Update each get a new instance.
        /// </summary>
        protected HttpRequestInfo GetAuthenticatedRequestInfo()
        {
            return new HttpRequestInfo
            {
                ContentType = "application/json",
                Headers =
                {
                    {
                        "Authorization", Authenticator.GetValues("access_token")
                    }
                }
            };
        }

        /// <summary>
        /// POSTs the JSON from GetCalendarData to the calendar's events collection and returns the
        /// event the API sends back; API errors become CloudWebException with the API message.
        /// </summary>
        public Event Add(Event anEvent)
        {
            var url = APIBase + "/calendar/v3/calendars/" + anEvent.CalendarID + "/events";
            var reqInfo = GetAuthenticatedRequestInfo();
            try
            {
                return
                   JsonComponentUtil.LoadFromJson<Event>(Post(url, GetCalendarData(anEvent), reqInfo));
            }
            catch (CloudWebException ex)
            {
                //read the error response
                var errorResponse = JsonComponentUtil.LoadFromJson<GoogleApiErrorResponse>(ex.Response);
                throw new CloudWebException(errorResponse.Error.Message);
            }
        }

        /// <summary>
        /// The PUT replaces the whole event at its Id and, like Add, returns the server's copy.
        /// </summary>
        public Event Update(Event anEvent)
        {
            var url = APIBase + "/calendar/v3/calendars/" + anEvent.CalendarID + "/events/" + anEvent.Id;
            var reqInfo = GetAuthenticatedRequestInfo();
            try
            {
                return
                    JsonComponentUtil.LoadFromJson<Event>(Put(url, GetCalendarData(anEvent), reqInfo));
            }
            catch (CloudWebException ex)
            {
                //read the error response
                var errorResponse = JsonComponentUtil.LoadFromJson<GoogleApiErrorResponse>(ex.Response);
                throw new CloudWebException(errorResponse.Error.Message);
            }
        }

        /// <summary>
        /// Builds the event JSON by string concatenation, escaping every free-text field with
        /// JsonEscape.
        /// </summary>
        protected string GetCalendarData(Event anEvent)
        {
            var start = anEvent.Start.DateTime;
            var end = anEvent.End.DateTime;
            var recurrence = "";
            var timeZone = "";
            string startTimeData;
            string endTimeData;
            string attendeesData = "";
            string googleVisibility = "";
            // Any visibility other than Public or Private is sent as "default".
            switch (anEvent.Visibility)
            {
                case Visibility.Public:
                    googleVisibility = "public";
                    break;
                case Visibility.Private:
                    googleVisibility = "private";
                    break;
                default:
                    googleVisibility = "default";
                    break;
            }
            // A timeZone is sent only with a recurrence and only on timed events, because Google
            // needs it to expand repeated dateTimes. Each line of Recurrence is sent as one rule.
            if (!string.IsNullOrEmpty(anEvent.Recurrence))
            {
                // Example: a Recurrence of two rule lines joined by CRLF becomes a two-element
                // array. A lone LF is not a separator, so text split only by LF stays in one
                // element.
                recurrence = "    , \"recurrence\": [\"" + string.Join("\", \"", Array.ConvertAll(anEvent.Recurrence.Split(new[] { "\r\n" }, StringSplitOptions.None), JsonEscape)) + "\"]";
                timeZone = ", \"timeZone\": \"" + JsonEscape(anEvent.TimeZone) + "\"";
            }
            // All-day events use date-only values with no time zone; timed events use dateTime.
            if (anEvent.IsAllDayEvent)
            {
                startTimeData = "\"date\": \"" + start.ToString("yyyy-MM-dd") + "\"";
                // The end date is exclusive, so an end not after start is sent as the next day.
                endTimeData = "\"date\": \"" + (end.Date > start.Date ? end : start.AddDays(1)).ToString("yyyy-MM-dd") + "\"";
            }
            else
            {
                // timeZone is empty unless Recurrence is set, so a plain timed event carries only
                // the DateTimeToWL text.
                startTimeData = "\"dateTime\": \"" + BRIRENEXBase.DateTimeToWL(start) + "\"" + timeZone;
                endTimeData = "\"dateTime\": \"" + BRIRENEXBase.DateTimeToWL(end) + "\"" + timeZone;
            }


            //check attendees
            if (anEvent.Attendees != null && anEvent.Attendees.Count > 0)
            {
                attendeesData = ", \"attendees\":[";
                for (int i = 0; i < anEvent.Attendees.Count; i++)
                {
                    if (i > 0) attendeesData += ",";
                    attendeesData += "{\"email\":\"" + JsonEscape(anEvent.Attendees[i].Email) + "\",\"displayName\":\"" + JsonEscape(anEvent.Attendees[i].Name) + "\"}";
                }
                attendeesData += "]";
            }

            // recurrence and attendeesData each begin with a comma, so they can follow visibility
            // directly or be empty. sequence is sent as a quoted number one above the event's
            // Sequence, so 2 is sent as "3".
            return "{" +
                   "    \"summary\": \"" + JsonEscape(anEvent.Summary) + "\", " +
                   "    \"description\": \"" + JsonEscape(anEvent.Description) + "\", " +
                   "    \"start\": { " + startTimeData + " }, " +
                   "    \"end\": { " + endTimeData + " }, " +
                   "    \"location\": \"" + JsonEscape(anEvent.Location) + "\", " +
                   "    \"sequence\": \"" + (anEvent.Sequence + 1).ToString() + "\", " +
                   "    \"visibility\": \"" + googleVisibility + "\"" + recurrence + attendeesData +
                   "}";
        }

        internal static string JsonEscape(string value)
        {
            if (value == null) return "";
            var sb = new StringBuilder(value.Length);
            foreach (var c in value)
            {
                switch (c)
                {
                    case '"': sb.Append("\\\""); break;
                    case '\\': sb.Append("\\\\"); break;
                    case '\n': sb.Append("\\n"); break;
                    case '\r': sb.Append("\\r"); break;
                    case '\t': sb.Append("\\t"); break;
                    default:
                        if (c < 0x20) sb.Append("\\u").Append(((int)c).ToString("x4"));
                        else sb.Append(c);
                        break;
                }
            }
            return sb.ToString();
        }

        #endregion

        #region SetParent helper method

        /// <summary>
        /// Links objectToSet to parentObject when it implements IGoogleCalendarComponent; any other
        /// object, and null, is left untouched.
        /// </summary>
        internal void SetParentFor(object objectToSet, object parentObject)
        {
            if (objectToSet is IGoogleCalendarComponent)
            {
                ((IGoogleCalendarComponent)objectToSet).Parent = parentObject;
            }
        }

        #endregion
    }
}
