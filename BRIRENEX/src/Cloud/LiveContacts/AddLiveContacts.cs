/*
 * Wraps a contacts REST API in an OAuth 2.0 component. Contact and ContactCollection are data
 * contracts whose member names match the JSON keys the service sends, and LiveContacts handles
 * sign-in, token refresh, reading contacts and adding them. The constructor registers the
 * parameters for each OAuth step and hooks BeforeGetAuthTokens, so InternalBeforeGetOAuth does the
 * code-for-token exchange and InternalRefreshAccess later renews the tokens; both write the same
 * four values into the authenticator. GetContacts parses the reply, sets the component as the
 * collection's parent and caches it in _contacts, which ReloadAll, Refresh and Close clear.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.Serialization;
using BRIRENEX.Cloud;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Cloud.Authentication;
using BRIRENEX.Cloud.OneDrive;

namespace BRIRENEX.Cloud.LiveContacts
{
    /// <summary>
    /// One contact as the service serializes it; each DataMember name is the JSON key read on load,
    /// while Gender carries no attribute and is only a typed view over GenderString.
    /// </summary>
    [Serializable]
    [DataContract(Name = "Contact")]
    public class Contact
    {
        [DataMember(Name = "id")]
        public string Id { get; set; }

        [DataMember(Name = "name")]
        public string FullName { get; set; }

        [DataMember(Name = "first_name")]
        public string FirstName { get; set; }

        [DataMember(Name = "last_name")]
        public string LastName { get; set; }

        [DataMember(Name = "gender")]
        public string GenderString { get; set; }
        /// <summary>
        /// Reading parses GenderString case-insensitively, so the service's lower-case text matches
        /// the enum member names; writing NotSpecified stores an empty string, and any other value
        /// stores its member name.
        /// </summary>
        public Gender Gender 
        { 
          get 
          {
              Gender myGen = Gender.NotSpecified;
              Enum.TryParse(GenderString, true, out myGen);
              return myGen;
          }
          set
          {
            if (value == Gender.NotSpecified)
                GenderString = String.Empty;
            else
                GenderString = value.ToString();
          }
        }
        /// <summary>
        /// Nullable so a missing birthday part stays null, and GetContactData then writes a JSON
        /// null for it.
        /// </summary>
        [DataMember(Name = "birth_day")]
        public int? BirthDay { get; set; }

        [DataMember(Name = "birth_month")]
        public int? BirthMonth { get; set; }

        [DataMember(Name = "user_id")]
        public string UserID { get; set; }

        [DataMember(Name = "is_friend")]
        public bool IsFriend { get; set; }

        [DataMember(Name = "is_favorite")]
        public bool IsFavorite { get; set; }

    }

    [Serializable]
    [DataContract(Name="ContactCollection")]
  public class ContactCollection : LiveContactsItemBase
  {
    /// <summary>
    /// The contacts in a listing reply sit under the JSON key data.
    /// </summary>
    [DataMember(Name = "data")]
    public List<Contact> Items { get; set; }
  }

    [DesignTimeVisible(true)]
    [ToolboxBitmap(typeof(LiveContacts))]
    public class LiveContacts : CloudOAuthBase
    {
        /// <summary>
        /// Base of every API URL; GetContacts and Add append a user id and a contacts path to it,
        /// so it must keep its trailing slash.
        /// </summary>
        private string APIBase = "https://apis.live.net/v5.0/";
        
      /// <summary>
      /// Last list fetched by GetContacts; null until the first fetch and again after ReloadAll.
      /// </summary>
      private ContactCollection _contacts;

      public LiveContacts()
      {
          ScopeCollection availableScopes = new ScopeCollection();
          availableScopes.Add("wl.basic");
          availableScopes.Add("wl.contacts_create");
          availableScopes.Add("wl.contacts_birthday");
          availableScopes.Add("wl.offline_access");

          OAuthInitParamCollection oauthParams = new OAuthInitParamCollection();
          // Values in braces are placeholders rather than literal text; the step argument ties
          // each parameter to one request, here the authorization request, and each one is
          // rendered into both the query string and the body.
          oauthParams.Add("client_id", new OAuthInitParam("", "{APPLICATION_KEY}", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content));
          oauthParams.Add("redirect_uri", new OAuthInitParam("", "{CALLBACKURL}", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content));
          oauthParams.Add("response_type", new OAuthInitParam("", "code", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content));
          oauthParams.Add("display", new OAuthInitParam("", "touch", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content));
          oauthParams.Add("locale", new OAuthInitParam("", "en", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content));
          oauthParams.Add("scope", new OAuthInitParam("", "{SCOPETEXT}", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content));

          // Parameters for the code-for-token exchange; {VALUE:code} takes the value stored under
          // code by the authorization step.
          oauthParams.Add("grant_type", new OAuthInitParam("", "authorization_code", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content));
          oauthParams.Add("client_id", new OAuthInitParam("", "{APPLICATION_KEY}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content));
          oauthParams.Add("client_secret", new OAuthInitParam("", "{APPLICATION_SECRET}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content));
          oauthParams.Add("code", new OAuthInitParam("", "{VALUE:code}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content));
          oauthParams.Add("redirect_uri", new OAuthInitParam("", "{CALLBACKURL}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content));
          oauthParams.Add("grant_type", new OAuthInitParam("", "authorization_code", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content));

          // Once tokens exist, the access token is attached to authenticated requests.
          oauthParams.Add("access_token", new OAuthInitParam("", "{access_token}", OAuthRequestSteps.AuthenticationHeaderRequest, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content));



          _authenticator = new OAuth(this, OAuthVersion.V2, oauthParams, availableScopes);
          Authenticator.CallBackUrl = "https://login.live.com/oauth20_desktop.srf"; 
          Authenticator.AuthorizationUrl = "https://login.live.com/oauth20_authorize.srf";
          // Routes the token exchange through InternalBeforeGetOAuth, which posts the prepared
          // parameters itself.
          Authenticator.BeforeGetAuthTokens += new OAuthHandlerEvent(InternalBeforeGetOAuth);
      }

      [Browsable(false)]
      public ContactCollection Contacts
      {
        get { return _contacts; }
      }

      protected void InternalBeforeGetOAuth(object sender, string url, ref bool handled)
      {
          // url holds the prepared parameter string; its first character is dropped and the rest
          // is posted as a form body, without the Authorization header because no token exists
          // yet.
          String r = Post("https://login.live.com/oauth20_token.srf", url.Substring(1), new HttpRequestInfo { DontSendAuthorization = true, ContentType = "application/x-www-form-urlencoded" });
          OAuthToken r2 = JsonComponentUtil.LoadFromJson<OAuthToken>(r, this);

          (sender as OAuth).Values["refresh_token"] = r2.RefreshToken;
          (sender as OAuth).Values["access_token"] = r2.AccessToken;
          (sender as OAuth).Values["expires_in"] = r2.ExpiresIn;
          (sender as OAuth).Values["authentication_token"] = r2.AuthenticationToken;
          // Reached only if the post and the parse succeed; an exception leaves handled false and
          // propagates to the authenticator.
          handled = true;

      }

      /// <summary>
      /// Trades the stored refresh token for new tokens and overwrites the same four values
      /// InternalBeforeGetOAuth sets; any failure in building, posting or parsing is caught and
      /// reported as false.
      /// </summary>
      protected override bool InternalRefreshAccess()
      {
          try
          {
              RequestParameters rp = new RequestParameters();
              rp["client_id"] = this.Authenticator.OAuthApplication.Key;
              rp["client_secret"] = this.Authenticator.OAuthApplication.Secret;
              rp["code"] = this.Authenticator.GetValues("code");
              rp["redirect_uri"] = this.Authenticator.CallBackUrl;
              rp["refresh_token"] = this.Authenticator.GetValues("refresh_token");
              // This grant type makes the token endpoint treat the request as a refresh rather
              // than a code exchange.
              rp["grant_type"] = "refresh_token";

              
              String r = Post("https://login.live.com/oauth20_token.srf", rp.Text, new HttpRequestInfo { DontSendAuthorization = true, ContentType = "application/x-www-form-urlencoded" });
              OAuthToken r2 = JsonComponentUtil.LoadFromJson<OAuthToken>(r, this);

              Authenticator.Values["refresh_token"] = r2.RefreshToken;
              Authenticator.Values["access_token"] = r2.AccessToken;
              Authenticator.Values["expires_in"] = r2.ExpiresIn;
              Authenticator.Values["authentication_token"] = r2.AuthenticationToken;
              return true;

          }
          catch
          {
              return false;

          }
      }
      
      
      
      /// <summary>
      /// Only an empty string is mapped to me; any other id is placed into the path as given.
      /// </summary>
      public ContactCollection GetContacts(string userId) // "me" = current logged user
      {
            if (userId == "")
                userId = "me";

            // Replaces the component's shared RequestInfo on every call, with an empty
            // AcceptEncoding.
            RequestInfo = new HttpRequestInfo();
            RequestInfo.AcceptEncoding = "";
            string s = Get(APIBase + userId + "/contacts/", RequestInfo);

            RequiredActiveState();
            // Parsed with no parent; SetParentFor then links the collection back to this
            // component.
            ContactCollection rcm = JsonComponentUtil.LoadFromJson<ContactCollection>(s, null);
            SetParentFor(rcm, this);
            _contacts = rcm;
            return rcm;
      }

      /// <summary>
      /// The overload already caches its result, so the assignment here stores the same object
      /// again.
      /// </summary>
      public ContactCollection GetContacts()
      {
          _contacts = GetContacts("me");
          return _contacts;
      }

      /// <summary>
      /// Sends the stored access token unchanged as the Authorization header value, with a JSON
      /// content type.
      /// </summary>
      protected HttpRequestInfo GetMyRequestInfo()
      {
          return new HttpRequestInfo { Headers ={ ["Authorization"] = Authenticator.GetValues("access_token") },
            ContentType = "application/json",
            AcceptEncoding = "text" };
      }

      /// <summary>
      /// Posts the body built by GetContactData to the current user's contacts and returns the
      /// contact parsed from the reply.
      /// </summary>
      public Contact Add(Contact contact)
      {
          var url = APIBase + "me/contacts";
          var rInfo = GetMyRequestInfo();
          return JsonComponentUtil.LoadFromJson<Contact>(Post(url, GetContactData(contact), rInfo), null); 
      }

      /// <summary>
      /// Builds the JSON body by concatenation and sends only the names, gender, birthday parts and
      /// the two flags; Id, FullName and UserID are left out. Example: gender not set, BirthDay 5,
      /// BirthMonth null, IsFriend true gives "gender": "", "birth_day": 5, "birth_month": null,
      /// "is_friend": true.
      /// </summary>
      protected string GetContactData(Contact item)
      {
          string data = "";
          // Lower-cased because bool.ToString gives True or False, while the JSON literals are
          // true and false.
          string isFriend = item.IsFriend.ToString().ToLower();
          string isFavorite = item.IsFavorite.ToString().ToLower();
          
          data = "{" +
              "    \"first_name\": \"" + item.FirstName + "\"," +
              "    \"last_name\": \"" + item.LastName + "\",";
          // An empty or NotSpecified gender is sent as an empty string; any other gender is sent
          // as its lower-case member name.
          data += "    \"gender\": \"" + ((String.IsNullOrEmpty(item.GenderString) || item.Gender == Gender.NotSpecified) ? "" : item.Gender.ToString().ToLower()) + "\",";
          data += "    \"birth_day\": " + (item.BirthDay.HasValue ? item.BirthDay.ToString() : "null") + "," +
              "    \"birth_month\": " + (item.BirthMonth.HasValue ? item.BirthMonth.ToString() : "null") + "," +
              "    \"is_friend\": " + isFriend + "," +
              "    \"is_favorite\": " + isFavorite + "}";
          return data;
      }

      public override void Close()
      {
          // Drops the cached contacts before the base class closes the component.
          ReloadAll();
          base.Close();
      }

      public void ReloadAll()
      {
          _contacts = null;
      }

      public override void Sync()
      {
        throw new NotImplementedException();
      }

      public override void Refresh()
      {
          ReloadAll();
      }

      /// <summary>
      /// If OnBeforeOpen returns true, opening counts as done without calling base.OpenInit or
      /// setting _active; otherwise _active is set and OnAfterOpen raised only after base.OpenInit
      /// succeeds.
      /// </summary>
      protected override bool OpenInit()
      {
          if (OnBeforeOpen()) return true;
          if (base.OpenInit())
          {
              _active = true;
              OnAfterOpen();
              return true;
          }
          else
              return false;
      }

      /// <summary>
      /// EndOpen runs on every exit, including the early returns for CantOpen and for a component
      /// that is already active.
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
              }
          }
          finally
          {
              EndOpen();
          }
      }

        /// <summary>
        /// Objects that do not implement ILiveContactsComponent are left untouched.
        /// </summary>
        internal void SetParentFor(object objectToSet, object parentObject)
        {
            if (objectToSet is ILiveContactsComponent)
                (objectToSet as ILiveContactsComponent).Parent = parentObject;
        }
    }
}
