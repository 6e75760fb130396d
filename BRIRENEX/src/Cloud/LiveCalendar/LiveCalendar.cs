/*
 * Connects to the Live calendar REST service through OAuth 2 and reads and writes calendars and
 * events. The constructor registers the OAuth parameters and hooks the token exchange.
 * InternalBeforeGetOAuth and InternalRefreshAccess carry out that exchange by posting to the token
 * endpoint and storing the returned tokens in the authenticator's Values. Event requests put the
 * stored access token in an Authorization header. Lists read by GetCalendars and GetCalendar are
 * cached in fields until ReloadAll, Refresh or Close clears them, and objects loaded from JSON are
 * linked back to this component through SetParentFor.
 */
using System;
using System.Collections.Generic;
using BRIRENEX.Cloud.Authentication;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Cloud.OneDrive;

namespace BRIRENEX.Cloud.LiveCalendar {
	[System.ComponentModel.DesignTimeVisible(true)]
	[System.Drawing.ToolboxBitmap(typeof(LiveCalendar))]
	public class LiveCalendar : Cloud.Base.CloudOAuthBase {
		#region Constructor & Finalizer

		/// <summary>
		/// Root that every request URL is built on by plain concatenation, so it must keep its
		/// trailing slash.
		/// </summary>
		private string APIBase = "https://apis.live.net/v5.0/";

		public LiveCalendar() {
			// All Required parameters for LiveCalendar Authentication is initialized here

			ScopeCollection scopes = new ScopeCollection {
				"wl.basic",
				"wl.calendars",
				"wl.calendars_update",
				"wl.offline_access"
			};

			// Each entry is tied to one OAuthRequestSteps step, so client_id and redirect_uri
			// appear twice: once for the authorize request and once for the token exchange;
			// access_token is bound to AuthenticationHeaderRequest.
			OAuthInitParamCollection initParams = new OAuthInitParamCollection {
				{"client_id", new OAuthInitParam(OAuthInitParamType.VALUE, "{APPLICATION_KEY}", OAuthRequestSteps.Authentication, (OAuthRenderLocation.Content | OAuthRenderLocation.QueryString), UrlEncodingType.Auto)},
				{"redirect_uri", new OAuthInitParam(OAuthInitParamType.VALUE, "{CALLBACKURL}", OAuthRequestSteps.Authentication, (OAuthRenderLocation.Content | OAuthRenderLocation.QueryString), UrlEncodingType.Auto)},
				{"response_type", new OAuthInitParam(OAuthInitParamType.VALUE, "code", OAuthRequestSteps.Authentication, (OAuthRenderLocation.Content | OAuthRenderLocation.QueryString), UrlEncodingType.Auto)},
				{"display", new OAuthInitParam(OAuthInitParamType.VALUE, "touch", OAuthRequestSteps.Authentication, (OAuthRenderLocation.Content| OAuthRenderLocation.QueryString), UrlEncodingType.Auto)},
				{"locale", new OAuthInitParam(OAuthInitParamType.VALUE, "en", OAuthRequestSteps.Authentication, (OAuthRenderLocation.Content | OAuthRenderLocation.QueryString), UrlEncodingType.Auto)},
				{"scope", new OAuthInitParam(OAuthInitParamType.VALUE, "{SCOPETEXT}", OAuthRequestSteps.Authentication, (OAuthRenderLocation.Content | OAuthRenderLocation.QueryString), UrlEncodingType.Auto)},
				{"client_id", new OAuthInitParam(OAuthInitParamType.VALUE, "{APPLICATION_KEY}", OAuthRequestSteps.GetAuthTokens, (OAuthRenderLocation.Content | OAuthRenderLocation.QueryString), UrlEncodingType.Auto)},
				{"client_secret", new OAuthInitParam(OAuthInitParamType.VALUE, "{APPLICATION_SECRET}", OAuthRequestSteps.GetAuthTokens, (OAuthRenderLocation.Content | OAuthRenderLocation.QueryString), UrlEncodingType.Auto)},
				{"code", new OAuthInitParam(OAuthInitParamType.VALUE, "{VALUE:code}", OAuthRequestSteps.GetAuthTokens, (OAuthRenderLocation.Content | OAuthRenderLocation.QueryString), UrlEncodingType.Auto)},
				{"redirect_uri", new OAuthInitParam(OAuthInitParamType.VALUE, "{CALLBACKURL}", OAuthRequestSteps.GetAuthTokens, (OAuthRenderLocation.Content | OAuthRenderLocation.QueryString), UrlEncodingType.Auto)},
				{"grant_type", new OAuthInitParam(OAuthInitParamType.VALUE, "authorization_code", OAuthRequestSteps.GetAuthTokens, (OAuthRenderLocation.Content | OAuthRenderLocation.QueryString), UrlEncodingType.Auto)},
				{"access_token", new OAuthInitParam(OAuthInitParamType.VALUE, "{access_token}", OAuthRequestSteps.AuthenticationHeaderRequest, (OAuthRenderLocation.Content | OAuthRenderLocation.QueryString), UrlEncodingType.Auto)}
				
			};

			_authenticator = new OAuth(this, OAuthVersion.V2, initParams, scopes);
			Authenticator.CallBackUrl = "https://login.live.com/oauth20_desktop.srf";
			Authenticator.AuthorizationUrl = "https://login.live.com/oauth20_authorize.srf";
			// With this handler attached, the token exchange runs through InternalBeforeGetOAuth.
			Authenticator.BeforeGetAuthTokens += InternalBeforeGetOAuth;
		}

		#endregion
		#region Internal Implementation

		/// <summary>
		/// Posts the token request as a form body without an Authorization header, parses the
		/// OAuthToken reply, and copies the refresh, access, expiry and authentication tokens into
		/// the sending OAuth's Values.
		/// </summary>
		protected void InternalBeforeGetOAuth(object sender, string url, ref bool handled) {
			// The first character of url is dropped and the rest is sent as the form body.
			string data = Post("https://login.live.com/oauth20_token.srf", url.Substring(1),
				new HttpRequestInfo { DontSendAuthorization = true, ContentType = "application/x-www-form-urlencoded" });

			OAuthToken token = JsonComponentUtil.LoadFromJson<OAuthToken>(data, this);

			((Authentication.OAuth)sender).Values["refresh_token"] = token.RefreshToken;
			((Authentication.OAuth)sender).Values["access_token"] = token.AccessToken;
			((Authentication.OAuth)sender).Values["expires_in"] = token.ExpiresIn;
			((Authentication.OAuth)sender).Values["authentication_token"] = token.AuthenticationToken;
			// handled is set only after all four values are stored; if the post or the parse
			// throws, the exception leaves this method and handled stays unchanged.
			handled = true;
		}

		/// <summary>
		/// Requests new tokens with grant_type refresh_token, reusing the stored refresh token and
		/// code. Any exception from building, posting or parsing yields false, and the stored
		/// values change only after a reply has been parsed.
		/// </summary>
		protected override bool InternalRefreshAccess() //refresh our access tokens.
		{
			try {
				RequestParameters requestParameters = new RequestParameters {
					["client_id"] = Authenticator.OAuthApplication.Key,
					["client_secret"] = Authenticator.OAuthApplication.Secret,
					["code"] = Authenticator.GetValues("code"),
					["redirect_uri"] = Authenticator.CallBackUrl,
					["refresh_token"] = Authenticator.GetValues("refresh_token"),
					["grant_type"] = "refresh_token"
				};

				string data = Post("https://login.live.com/oauth20_token.srf", requestParameters.Text,
                                   new HttpRequestInfo { DontSendAuthorization = true, ContentType = "application/x-www-form-urlencoded" });

				OAuthToken token = JsonComponentUtil.LoadFromJson<OAuthToken>(data, this);

				Authenticator.Values["refresh_token"] = token.RefreshToken;
				Authenticator.Values["access_token"] = token.AccessToken;
				Authenticator.Values["expires_in"] = token.ExpiresIn;
				Authenticator.Values["authentication_token"] = token.AuthenticationToken;

				return true;
			} catch {
				return false;
			}
		}

		#endregion

		#region Calendars

		/// <summary>
		/// Cache of the last calendar list; null until GetCalendars runs, and null again after
		/// ReloadAll.
		/// </summary>
		private List<Calendar> _calendars = null;

		/// <summary>
		/// Requests the me/calendars/ path with AcceptEncoding cleared, checks RequiredActiveState
		/// once the response is in, then caches and returns the deserialized list.
		/// </summary>
		public List<Calendar> GetCalendars(string userId) {
			RequestInfo = new HttpRequestInfo();
			RequestInfo.AcceptEncoding = "";

			string json = Get(APIBase + @"me/calendars/", RequestInfo);

			RequiredActiveState();

			LiveCalendars calendars = JsonComponentUtil.LoadFromJson<LiveCalendars>(json, null);
			// Links the wrapper to this component, so its LiveCalendar property can find it by
			// walking parents.
			SetParentFor(calendars, this);
			_calendars = calendars.Calendars;

			return _calendars;
		}

		public List<Calendar> GetCalendars() {
			_calendars = GetCalendars("me");

			return _calendars;
		}

		[System.ComponentModel.Browsable(false)]
		public List<Calendar> Calendars {
			get => _calendars;
		}

		#endregion

		#region Events

		/// <summary>
		/// Cache of the events from the last GetCalendar call, exposed through the Calendar
		/// property.
		/// </summary>
		private List<Event> _calendar = null;

		[System.ComponentModel.Browsable(false)]
		public List<Event> Calendar {
			get => _calendar;
		}

		/// <summary>
		/// An empty calendarId becomes "me"; null is not replaced. The date range is sent only when
		/// both dates differ from DateTime.MinValue: with just startDate set, the URL carries no
		/// time filter.
		/// </summary>
		public List<Event> GetCalendar(string calendarId, DateTime startDate, DateTime endDate) {
			if (calendarId == "") {
				calendarId = "me";
			}

			string url = $"{APIBase}{calendarId}/events";
			if (startDate != DateTime.MinValue && endDate != DateTime.MinValue) {
				url += $@"?start_time={BRIRENEX.Common.BRIRENEXBase.DateToWL(startDate)}&end_time={BRIRENEX.Common.BRIRENEXBase.DateToWL(endDate)}";
			}

			string json = Get(url, GetMyGetRequestInfo());

			RequiredActiveState();

			CalendarEvents es = JsonComponentUtil.LoadFromJson<CalendarEvents>(json, null);
			SetParentFor(es, this);
			_calendar = es.Events;

			return _calendar;
		}

		/// <summary>
		/// The Authorization header carries the access_token value exactly as stored, with no
		/// scheme prefix added here.
		/// </summary>
		protected HttpRequestInfo GetMyGetRequestInfo() {
			return new HttpRequestInfo { Headers = { ["Authorization"] = Authenticator.GetValues("access_token") }, AcceptEncoding = "json" };
		}

		protected HttpRequestInfo GetMyPostRequestInfo() {
			return new HttpRequestInfo { Headers = { ["Authorization"] = Authenticator.GetValues("access_token") }, ContentType = "application/json", AcceptEncoding = "json" };
		}

		/// <summary>
		/// Posts to the events path of the event's CalendarID and returns the event parsed from the
		/// reply; the returned event is not linked to a parent.
		/// </summary>
		public Event AddEvent(Event anEvent) {
			string url = $"{APIBase}{anEvent.CalendarID}/events";

			return JsonComponentUtil.LoadFromJson<Event>(Post(url, GetCalendarData(anEvent), GetMyPostRequestInfo()), null);
		}

		/// <summary>
		/// Uses the event Id as the whole path under the API root and sends, with PUT, the same
		/// body that AddEvent builds.
		/// </summary>
		public Event UpdateEvent(Event anEvent) {
			string url = $"{APIBase}{anEvent.Id}";

			return JsonComponentUtil.LoadFromJson<Event>(Put(url, GetCalendarData(anEvent), GetMyPostRequestInfo()), null);
		}

		/// <summary>
		/// Sends DELETE with no body to the path formed from the event Id, using the GET header
		/// set.
		/// </summary>
		public void DeleteEvent(Event anEvent) {
			string url = $"{APIBase}{anEvent.Id}";

            Delete(url, default(string), GetMyGetRequestInfo());
		}

		/// <summary>
		/// Builds the request body by plain string concatenation. Text values are JSON-escaped, and
		/// a trailing space is added after the name. Booleans and enum names are lower-cased, so
		/// true becomes "true" and Busy becomes "busy".
		/// </summary>
		protected string GetCalendarData(Event Event) {
			DateTime dat1 = Event.StartTime;
			DateTime dat2 = Event.EndTime;
			string nam1 = GoogleCalendar.GoogleCalendar.JsonEscape(Event.Name);
			string desc = GoogleCalendar.GoogleCalendar.JsonEscape(Event.Description);
			string loc1 = GoogleCalendar.GoogleCalendar.JsonEscape(Event.Location);
			// IsAllDay is written without quotes, so the body holds a JSON boolean, while
			// availability and visibility are written as quoted strings.
			string alDa = Event.IsAllDay.ToString().ToLower();
			string avai = Event.Availability.ToString().ToLower();
			string vis = Event.Visibility.ToString().ToLower();

			return "{" +
				   "    \"name\": \"" + nam1 + " \"," +
				   "    \"description\": \"" + desc + "\"," +
				   "    \"start_time\": \"" + BRIRENEX.Common.BRIRENEXBase.DateTimeToWL(dat1) + "\"," +
				   "    \"end_time\": \"" + BRIRENEX.Common.BRIRENEXBase.DateTimeToWL(dat2) + "\"," +
				   "    \"location\": \"" + loc1 + "\"," +
				   "    \"is_all_day_event\": " + alDa + "," +
				   "    \"availability\": \"" + avai + "\"," +
				   "    \"visibility\": \"" + vis + "\"" +
				   "}";
		}
		#endregion

		#region Open/Close/Sync

		/////// <summary>
		/////// Closes the connection.
		/////// </summary>
		public override void Close() {
			// Clears both caches before the base class closes, so a later Open starts without old
			// lists.
			ReloadAll();
			base.Close();
		}

		/////// <summary>
		/////// Reloads e's cached information.
		/////// </summary>
		public void ReloadAll() {
			_calendars = null;
			_calendar = null;
		}

		/// <summary>
		/// Sync is not available for this component; callers get NotSupportedException.
		/// </summary>
		public override void Sync() {
			throw new NotSupportedException();
		}

		/////// <summary>
		/////// Refreshes the info for e component.
		/////// </summary>
		public override void Refresh() {
			ReloadAll();
		}

		/// <summary>
		/// If OnBeforeOpen returns true, the open is reported as done without calling base.OpenInit
		/// or setting _active. Otherwise _active is set and OnAfterOpen is raised only when
		/// base.OpenInit succeeds.
		/// </summary>
		protected override bool OpenInit() {
			if (OnBeforeOpen()) {
				return true;
			}

			if (base.OpenInit()) {
				_active = true;
				OnAfterOpen();

				return true;
			}

			return false;
		}
		/// <summary>
		/// EndOpen runs in the finally block on every path, including the CantOpen return, which
		/// happens before BeginOpen, and the already-Active return.
		/// </summary>
		public override void Open() {
			try {
				if (CantOpen) { return; } 
				BeginOpen();
				if (Active) {
					return;
				}

				if (OpenInit()) {
					_active = true;
				}
			} finally {
				EndOpen();
			}
		}

		#endregion

		/// <summary>
		/// Objects that do not implement ILiveCalendarComponent are left untouched, and no error is
		/// raised.
		/// </summary>
		internal void SetParentFor(object objectToSet, object parentObject) {
			if (objectToSet is ILiveCalendarComponent t) {
				t.Parent = parentObject;
			}
		}
	}
}
