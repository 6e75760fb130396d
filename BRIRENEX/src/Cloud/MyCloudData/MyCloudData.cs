/*
 * Wraps a remote table data store behind an HTTP client that authorizes with OAuth 2. It offers
 * record queries and writes, binary field transfer, table sharing, table and field schema
 * management, current-user lookup and report posting. Most public operations first call
 * RequiredActiveState and build a request carrying the stored access token. Each then serializes a
 * service-model object to JSON and sends it with the inherited Get, Post, Put or Delete helpers. A
 * CloudWebException from the server becomes a MyCloudDataException carrying the message parsed
 * from the error body. The token is obtained by InternalBeforeGetOAuth during the authenticator's
 * token step, and the table list is cached in the tables field until Close, CreateTable or
 * UpdateTable clears it.
 */
namespace BRIRENEX.Cloud.MyCloudData
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Linq;
    using ServiceModel.Entities;
    using BRIRENEX.Cloud.MyCloudData.ServiceModel.MetaData;
    using BRIRENEX.Cloud.MyCloudData.ServiceModel.Users;
    using BRIRENEX.Cloud.MyCloudData.Serialization;
    using BRIRENEX.Cloud.MyCloudData.Shares;
    using BRIRENEX.Cloud.Base;
    using BRIRENEX.Cloud.MyCloudData.ServiceModel.Tables;
    using BRIRENEX.Cloud.Authentication;
    using BRIRENEX.Cloud.MyCloudData.Entities;
    using BRIRENEX.Cloud.MyCloudData.Exceptions;
    using BRIRENEX.Cloud.MyCloudData.MetaData;
    using BRIRENEX.Cloud.MyCloudData.ServiceModel.Exceptions;
    using BRIRENEX.Cloud.MyCloudData.Tables;
    using BRIRENEX.Cloud.MyCloudData.Users;
    using System.IO;
    using System.Collections;
    using System.Collections.Generic;
    using System.Net;
    using BRIRENEX.Cloud.MyCloudData.FieldValues;

    /// <summary>
    /// Shown to designers with a toolbox image looked up by this type; the base class supplies the
    /// authenticator, the HTTP helpers and the open and active state used below.
    /// </summary>
    [DesignTimeVisible(true), ToolboxBitmap(typeof(MyCloudData))]
    public class MyCloudData : CloudOAuthBase, IMyCloudDataService
    {
        /// <summary>
        /// Root of every endpoint called here, including the token and report endpoints; paths are
        /// appended by plain concatenation, so each suffix starts with a slash.
        /// </summary>
        private const String ApiBase = "https://datastore.example:8085/v2";

        /// <summary>
        /// Holds the WebClient of the report upload started by AsyncPost until AsyncPostDone
        /// disposes and clears it; only one reference is kept, so a second AsyncPost overwrites it.
        /// </summary>
        private WebClient AsyncClient;
        public MyCloudData()
        {
            // No scopes are requested; the collection stays empty.
            var scopes = new ScopeCollection();
            // Each parameter is tied to one OAuth step, so client_id and redirect_uri appear once
            // for the authorization request and once for the token request. The token request also
            // carries the client secret, the grant type and the returned code. The oauth_token
            // entry is rendered as a header on authenticated requests rather than in the query
            // string or body.
            var initParams = new OAuthInitParamCollection
            {
                {
                    "client_id", new OAuthInitParam("", "{APPLICATION_KEY}", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content, UrlEncodingType.Auto)
                },
                {
                    "redirect_uri", new OAuthInitParam("", "{CALLBACKURL}", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content, UrlEncodingType.Auto)
                },
                {
                   "response_type", new OAuthInitParam("", "code", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content, UrlEncodingType.Auto)
                },
                {
                    "client_id", new OAuthInitParam("", "{APPLICATION_KEY}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content, UrlEncodingType.Auto)
                },
                {
                    "client_secret", new OAuthInitParam("", "{APPLICATION_SECRET}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content, UrlEncodingType.Auto)
                },
                {
                    "grant_type", new OAuthInitParam("", "authorization_code", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content, UrlEncodingType.Auto)
                },
                {
                    "code", new OAuthInitParam("", "{VALUE:code}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content, UrlEncodingType.Auto)
                },
                {
                    "redirect_uri", new OAuthInitParam("", "{CALLBACKURL}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.QueryString | OAuthRenderLocation.Content, UrlEncodingType.Auto)
                },
                {
                    "oauth_token", new OAuthInitParam("", "{access_token}", OAuthRequestSteps.AuthenticationHeaderRequest, OAuthRenderLocation.Header, UrlEncodingType.Auto)
                }
            };

            // The authenticator gets this instance, OAuth version 2, the parameters above and the
            // empty scope set, then its callback and authorization addresses.
            _authenticator = new OAuth(this, OAuthVersion.V2, initParams, scopes)
            {
                CallBackUrl = "http://127.0.0.1/",
                AuthorizationUrl = "https://datastore.example:8085/login.html#"
            };

            // InternalBeforeGetOAuth runs before the authenticator fetches tokens and stores the
            // access token that CreateAuthenticatedRequestInfo later reads.
            Authenticator.BeforeGetAuthTokens += InternalBeforeGetOAuth;

            MyCloudDataContext.Service = this;
        }

        /// <summary>
        /// Sends the filter to the table-filter endpoint and deserializes the returned rows against
        /// query.MetaData. With PageSize 0 the result holds only those rows. Any other page size
        /// makes a second request through GetQueryCount for the total, so a paged query costs two
        /// round trips. For example, PageSize 20 with PageIndex 2 yields that page's rows plus the
        /// server's total.
        /// </summary>
        public MyCloudDataEntityQueryResult Query(MyCloudDataEntityQuery query)
        {
            RequiredActiveState();

            // The cast runs the conversion to the wire model, which is what gets serialized.
            var jsonObj = JsonComponentUtil.GetJsonFrom((EntityQueryModel)query, false);

            try
            {
                var jsonResponse = Post(ApiBase + "/data/tablefilter", jsonObj, CreateAuthenticatedRequestInfo());

                // ToList runs the deserialization here, inside the try, instead of when the caller
                // enumerates.
                var objs = new MyCloudDataEntitySerializer().Deserialize(query.MetaData, jsonResponse).ToList();

                return
                    query.PageSize == 0 ? new MyCloudDataEntityQueryResult(objs) :
                    new MyCloudDataEntityQueryResult(objs, pageSize: query.PageSize, pageIndex: query.PageIndex, totalRecords: GetQueryCount(query));
            }
            catch (Exception exc)
            {
                // Server errors arrive as CloudWebException; the response body is parsed as a
                // MyCloudDataApiError and its Message is rethrown as MyCloudDataException. Every
                // other method here repeats this translation.
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }

                // Anything that is not a CloudWebException, such as a deserialization error,
                // propagates unchanged with its stack trace.
                throw;
            }
        }

        /// <summary>
        /// Uses the same query conversion as Query, so the count reflects the same filter, and
        /// returns the Count member of the reply.
        /// </summary>
        public int GetQueryCount(MyCloudDataEntityQuery query)
        {
            RequiredActiveState();

            var jsonObj = JsonComponentUtil.GetJsonFrom((EntityQueryModel)query, false);

            try
            {
                var jsonResponse = Post(ApiBase + "/data/tablecount", jsonObj, CreateAuthenticatedRequestInfo());

                return JsonComponentUtil.LoadFromJson<EntityCountModel>(jsonResponse).Count;
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }

                throw;
            }
        }

        /// <summary>
        /// Inserts one record. It first loads the table's field metadata, which costs an extra
        /// request, then converts each supplied non-binary value to its wire string. It posts the
        /// result and returns the new id parsed from the reply's _id member. Binary content is not
        /// sent here; SaveBlob uploads it per field.
        /// </summary>
        public long AddEntity(MyCloudDataEntity entityToAdd)
        {
            RequiredActiveState();
            var tableMetaData = GetTableMetaData(entityToAdd.TableId);
            // A null metadata result stops the insert with a plain Exception rather than
            // MyCloudDataException.
            if (tableMetaData == null)
            {
                throw new Exception("Could not find table");
            }
            var convertProvider = new MyCloudDataFieldValueConversionProvider();
            var updatedFields = new Dictionary<string, string>();
            // Walking the table's fields instead of the entity's values drops any value whose name
            // the table lacks. Name matching follows the key comparison of entity.values.
            foreach (var field in tableMetaData.Fields)
            {
                if (field.DataType != MyCloudDataFieldDataType.Binary && entityToAdd.values.ContainsKey(field.FieldName))
                {
                    var value = entityToAdd.GetValue(field.FieldName);
                    // A null value is still included, as an explicit null; only non-null values go
                    // through the conversion provider for the field's data type.
                    if (value == null)
                        updatedFields.Add(field.FieldName, null);
                    else
                    {
                        var strValue = convertProvider.ToString(field.DataType, value);
                        updatedFields.Add(field.FieldName, strValue);
                    }
                }
            }

            var model = new SingleEntityModel
            {
                TableId = entityToAdd.TableId.ToString(),
                Fields = updatedFields
            };

            // The reply must be a JSON object whose _id member's text parses as a long. Otherwise
            // the cast, the key lookup or long.Parse throws, and since that is not a
            // CloudWebException it propagates as is.
            var reqJson = JsonSerializer.Serialize(model);
            try
            {
                var jsonResponse = Post(ApiBase + "/data/table", reqJson, CreateAuthenticatedRequestInfo());
                var deserializedObj = JSonDeserializer.Deserialize(jsonResponse);
                var entityId = (deserializedObj as Dictionary<string, object>)["_id"].ToString();
                return long.Parse(entityId);
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        /// <summary>
        /// Deletes several records in one request by joining the ids with commas into recordid. Ids
        /// 3, 7 and 12 give recordid=3,7,12, and an empty sequence gives an empty recordid.
        /// </summary>
        public void DeleteEntities(int tableId, IEnumerable<long> entityIds)
        {
            RequiredActiveState();

            try
            {
                Delete(String.Format(ApiBase + "/data/table?tableid={0}&recordid={1}", tableId, String.Join(",", entityIds)), requestInfo: CreateAuthenticatedRequestInfo());
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        /// <summary>
        /// Converts fields exactly as AddEntity does but sends the model with PUT, and the
        /// dictionary starts with the record id under _ID.
        /// </summary>
        public void UpdateEntity(MyCloudDataEntity entityToUpdate)
        {
            RequiredActiveState();
            var tableMetaData = GetTableMetaData(entityToUpdate.TableId);
            if (tableMetaData == null)
            {
                throw new Exception("Could not find table");
            }
            var convertProvider = new MyCloudDataFieldValueConversionProvider();
            // _ID is added before the field loop, so a table field also named _ID and present in
            // values would collide with this key and Dictionary.Add would throw.
            var updatedFields = new Dictionary<string, string> { { "_ID", entityToUpdate.Id.ToString() } };

            foreach (var field in tableMetaData.Fields)
            {
                if (field.DataType != MyCloudDataFieldDataType.Binary && entityToUpdate.values.ContainsKey(field.FieldName))
                {
                    var value = entityToUpdate.GetValue(field.FieldName);
                    if (value == null)
                        updatedFields.Add(field.FieldName, null);
                    else
                    {
                        var strValue = convertProvider.ToString(field.DataType, value);
                        updatedFields.Add(field.FieldName, strValue);
                    }
                }
            }

            var model = new SingleEntityModel
            {
                TableId = entityToUpdate.TableId.ToString(),
                Fields = updatedFields

            };

            var jsonObj = JsonSerializer.Serialize(model);

            try
            {
                Put(ApiBase + "/data/table", jsonObj, CreateAuthenticatedRequestInfo());
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        /// <summary>
        /// Sets the same values on several records in one PUT to the endpoint UpdateEntity uses;
        /// the model carries the id list instead of _ID. Because conversion goes through
        /// GetFieldsToUpdate, null values are left out here, whereas UpdateEntity sends them as
        /// null.
        /// </summary>
        public void UpdateMultipleEntities(int tableId, IEnumerable<long> entityIds, IDictionary<string, object> fieldsToUpdate)
        {
            RequiredActiveState();

            var updatedFields = GetFieldsToUpdate(tableId, fieldsToUpdate);

            var model = new UpdateMultipleEntitiesModel
            {
                TableId = tableId.ToString(),
                EntityIds = entityIds,
                Fields = updatedFields
            };

            var jsonObj = JsonSerializer.Serialize(model);

            try
            {
                Put(ApiBase + "/data/table", jsonObj, CreateAuthenticatedRequestInfo());
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        /// <summary>
        /// Builds the wire dictionary for bulk updates from one metadata request. It keeps only
        /// non-binary table fields that fieldsToUpdate names with a non-null value, each converted
        /// by its data type. Take a table with Name as text, Photo as binary and Note: the input
        /// {Name: "A", Photo: bytes, Note: null, Extra: 5} yields {Name: "A"}.
        /// </summary>
        private Dictionary<string, string> GetFieldsToUpdate(int tableId, IDictionary<string, object> fieldsToUpdate)
        {
            var tableMetaData = GetTableMetaData(tableId);
            if (tableMetaData == null)
            {
                throw new Exception("Could not find table");
            }
            var convertProvider = new MyCloudDataFieldValueConversionProvider();
            var updatedFields = new Dictionary<string, string>();

            foreach (var field in tableMetaData.Fields)
            {
                if (field.DataType != MyCloudDataFieldDataType.Binary &&
                    fieldsToUpdate.ContainsKey(field.FieldName))
                {
                    var value = fieldsToUpdate[field.FieldName];
                    // Skipping nulls means a bulk update cannot set a field to null.
                    if (value != null)
                    {
                        var strValue = convertProvider.ToString(field.DataType, value);
                        updatedFields.Add(field.FieldName, strValue);
                    }
                }
            }

            return updatedFields;
        }

        /// <summary>
        /// Applies the converted values to every record of the table with one PUT to the table/all
        /// endpoint; no id list is sent.
        /// </summary>
        public void UpdateAllEntities(int tableId, IDictionary<string, object> fieldsToUpdate)
        {
            RequiredActiveState();

            var updatedFields = GetFieldsToUpdate(tableId, fieldsToUpdate);

            var model = new UpdateAllEntitiesModel
            {
                TableId = tableId.ToString(),
                Fields = updatedFields
            };

            var jsonObj = JsonSerializer.Serialize(model);
            try
            {
                Put(ApiBase + "/data/table/all", jsonObj, CreateAuthenticatedRequestInfo());
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }

        }

        /// <summary>
        /// Downloads one binary field of one record into a new MemoryStream; the record and field
        /// are named in the query string built by RequestParameters.
        /// </summary>
        public Stream GetBlob(int tableId, long entityId, string blobFieldName)
        {
            RequiredActiveState();

            var parameters = new RequestParameters();
            parameters["tableid"] = tableId.ToString();
            parameters["id"] = entityId.ToString();
            parameters["fieldname"] = blobFieldName;
            var uri = ApiBase + "/data/files?" + parameters.Text;

            try
            {
                // The stream is created here and handed to the caller, who owns it from then on.
                var outStream = new MemoryStream();
                Get(uri, outStream, CreateAuthenticatedRequestInfo());
                return outStream;
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        /// <summary>
        /// Uploads a stream into one binary field as a multipart/form-data POST, with the record
        /// and field named in the query string. The body holds a single part called file, using the
        /// field name as its file name and an octet-stream content type.
        /// </summary>
        public void SaveBlob(int tableId, long entityId, string blobFieldName, Stream fileStream)
        {
            RequiredActiveState();

            var queryParms = new RequestParameters();
            queryParms["tableid"] = tableId.ToString();
            queryParms["id"] = entityId.ToString();
            queryParms["fieldname"] = blobFieldName;

            // A separate parameter list from the query parameters, because this one becomes the
            // request body.
            var parameterList = new RequestParameters();
            parameterList.AddStream("file", blobFieldName /* file name */, fileStream, "application/octet-stream");
            parameterList.ContentType = "multipart/form-data";
            var postStream = parameterList.Stream;

            var uri = ApiBase + "/data/files?" + queryParms.Text;

            // A fresh request info is built per call, so changing its content type and adding the
            // multipart settings here does not affect other requests.
            var requestInfo = CreateAuthenticatedRequestInfo();
            requestInfo.ContentType = parameterList.ContentType;
            requestInfo.ContentRequestParameters = parameterList;
            requestInfo.ContainsMultipartRequest = true;
            var outStream = new CloudStringStream();
            try
            {
                Post(uri, postStream, outStream, requestInfo);
            }
            catch (Exception exc)
            {
                if (exc is CloudWebException cloudWebException)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        /// <summary>
        /// Converts the share to its service model and sets the target table id on it, replacing
        /// any id it carried. It then posts it to the table-share endpoint without inspecting the
        /// reply.
        /// </summary>
        public void SaveShare(int tableId, MyCloudDataTableShare share)
        {
            RequiredActiveState();

            var serviceModelShare = (ShareModel)share;
            serviceModelShare.TableId = tableId;
            var jsonObj = JsonComponentUtil.GetJsonFrom(serviceModelShare, false);

            try
            {
                Post(ApiBase + "/schema/share/table", jsonObj, CreateAuthenticatedRequestInfo());
            }
            catch (Exception exc)
            {
                if (exc is CloudWebException cloudWebException)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }

        }

        /// <summary>
        /// Lists the shares of one table by GET with tableid in the query.
        /// </summary>
        public IEnumerable<MyCloudDataTableShare> GetTableShares(int tableId)
        {
            RequiredActiveState();

            try
            {
                var parameters = new RequestParameters();

                parameters["tableid"] = tableId.ToString();
                var uri = ApiBase + "/schema/share/table?" + parameters.Text;

                var response = Get(uri, CreateAuthenticatedRequestInfo());

                var collection = JsonComponentUtil.LoadFromJson<IEnumerable<ShareModel>>(response);

                // Each ShareModel is converted back to MyCloudDataTableShare; ToList materializes
                // inside the try so conversion errors surface here.
                return collection.Select(result => (MyCloudDataTableShare)result).ToList();
            }
            catch (Exception exc)
            {
                if (exc is CloudWebException cloudWebException)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        /// <summary>
        /// Performs the token exchange itself instead of leaving it to the authenticator, then sets
        /// handled to true. url must have at least one character and sender must be the OAuth
        /// instance; otherwise Substring or the cast throws.
        /// </summary>
        protected void InternalBeforeGetOAuth(object sender, string url, ref bool handled)
        {
            var requestInfo = new HttpRequestInfo()
            {
                DontSendAuthorization = true,
                ContentType = "application/x-www-form-urlencoded"
            };

            // The first character of url is dropped and the rest is posted as a form-encoded body.
            // DontSendAuthorization is set because no access token exists yet at this point.
            var jsonResponse = Post(String.Format(ApiBase + "/oauth/token"), url.Substring(1), requestInfo);

            // Storing the token under access_token on the authenticator is what
            // CreateAuthenticatedRequestInfo reads for every later request.
            var authToken = JsonComponentUtil.LoadFromJson<MyCloudDataOAuthToken>(jsonResponse, this);
            ((OAuth)sender).Values["access_token"] = authToken.AccessToken;

            handled = true;
        }

        /// <summary>
        /// Clearing the cached table list before the base close makes the next Tables read after
        /// reopening load the list again.
        /// </summary>
        public override void Close()
        {
            tables = null;
            base.Close();
        }

        public override void Sync()
        {
            throw new NotImplementedException();
        }

        public override void Refresh()
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// If OnBeforeOpen returns true, this reports success immediately without calling
        /// base.OpenInit or setting _active. Otherwise a successful base initialization marks the
        /// component active and then raises OnAfterOpen. False is returned only when base.OpenInit
        /// fails.
        /// </summary>
        protected override bool OpenInit()
        {
            if (OnBeforeOpen())
                return true;
            else
            {
                if (base.OpenInit())
                {
                    _active = true;

                    OnAfterOpen();

                    return true;
                }
              
            }
            return false;
        }

        /// <summary>
        /// Returns early when CantOpen is set, or after BeginOpen when already Active; otherwise it
        /// runs OpenInit. The finally block calls EndOpen on every exit from the try, including the
        /// CantOpen return that comes before BeginOpen.
        /// </summary>
        public override void Open()
        {
            try
            {
                if (CantOpen)
                    return;
                BeginOpen();
                if (Active)
                    return;

                // _active may already have been set inside OpenInit; setting it again here is
                // harmless.
                if (OpenInit())
                    _active = true;
            }
            finally
            {
                EndOpen();
            }
        }

        /// <summary>
        /// Builds a new request info for each call with a JSON content type and an Authorization
        /// header holding the authenticator's access_token value.
        /// </summary>
        HttpRequestInfo CreateAuthenticatedRequestInfo()
        {
            var requestInfo = new HttpRequestInfo()
            {
                ContentType = "application/json",
                Headers = { { "Authorization", Authenticator.GetValues("access_token") } }
            };
            return requestInfo;

        }

        /// <summary>
        /// Report requests use a fixed Authorization value instead of the OAuth token, so
        /// AddReportEntity does not require RequiredActiveState or an opened session.
        /// </summary>
        HttpRequestInfo CreateReportAuthenticationInfo()
        {
            var requestInfo = new HttpRequestInfo()
            {
                ContentType = "application/json",
                Headers = { { "Authorization", "use serial number" } }
            };
            return requestInfo;

        }

        /// <summary>
        /// Assembles the field set for a report record, truncating each input to its column limit.
        /// The limits are 128 characters for report, 22 for serialnumber, and 16 each for version
        /// and winversion. A 200-character report keeps its first 128 characters, and a null
        /// argument throws at its Length check.
        /// </summary>
        public Dictionary<string , string> BuildReportRecordFields(string serialnumber, string version, string winversion, string report)
        {
            Dictionary<string, string> fields = new Dictionary<string, string>();
            if (report.Length > 128)
                report = report.Substring(0, 128);
            if (serialnumber.Length > 22)
                serialnumber = serialnumber.Substring(0, 22);
            if (version.Length > 16)
                version = version.Substring(0, 16);
            if (winversion.Length > 16)
                winversion = winversion.Substring(0, 16);

            fields.Add("REPORT", report);
            fields.Add("SN", serialnumber);
            fields.Add("VERS", version);
            fields.Add("WVERS", winversion);
            // The timestamp is taken in UTC at build time, not when the report is sent.
            fields.Add("TIMESTAMP", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"));
            return fields;
        }

        /// <summary>
        /// Starts a non-blocking POST of an already serialized JSON body to the report endpoint
        /// with the same fixed authorization as CreateReportAuthenticationInfo. Exceptions raised
        /// while starting are caught and discarded, so this method does not throw.
        /// </summary>
        public void AsyncPost(string jsonString)
        {
            try
            {
                AsyncClient = new WebClient();
                AsyncClient.Headers[HttpRequestHeader.ContentType] = "application/json";
                AsyncClient.Headers[HttpRequestHeader.Authorization] = "use serial number";
                // The completion handler is what releases the client, so it must be attached
                // before the upload starts.
                AsyncClient.UploadStringCompleted +=
                    new UploadStringCompletedEventHandler(AsyncPostDone);

                var uri = new Uri(ApiBase + "/data/report");
                AsyncClient.UploadStringAsync(uri, jsonString);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Runs when the upload finishes or is cancelled. It detaches itself, disposes the client
        /// held in AsyncClient and clears the field, discarding any exception raised along the way.
        /// </summary>
        private void AsyncPostDone(object sender, UploadStringCompletedEventArgs data)
        {
            try
            {
                // Only an uncancelled, error-free upload has a Result to parse; reading Result
                // after an error or cancellation would throw.
                if (!data.Cancelled)
                {
                    if (data.Error == null)
                    {
                        JSonDeserializer.Deserialize(data.Result);
                    }
                    else
                    {
                        var e = data.Error.Message;
                    }
                }
                // A new delegate instance still removes the handler added in AsyncPost, because
                // delegates compare equal by target and method.
                AsyncClient.UploadStringCompleted -=
                        new UploadStringCompletedEventHandler(AsyncPostDone);
                AsyncClient.Dispose();
                AsyncClient = null;
            }
            catch(Exception)
            {
            }
        }

        /// <summary>
        /// Cancels the pending report upload if one is running. WebClient still raises
        /// UploadStringCompleted with Cancelled set, so AsyncPostDone then disposes the client.
        /// </summary>
        public void AbortAsyncClientCheck()
        {
            try
            {
                if (AsyncClient != null && AsyncClient.IsBusy)
                    AsyncClient.CancelAsync();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Wraps the given fields in a SingleEntityModel for the table and serializes it before
        /// starting the upload.
        /// </summary>
        public void AsyncReportPost(int tableId, Dictionary<string,string> fields)
        {
            var model = new SingleEntityModel
            {
                TableId = tableId.ToString(),
                Fields = fields
            };

            var reqJson = JsonSerializer.Serialize(model);
            try
            {
               // Returns as soon as the upload is started; the outcome is handled only in
               // AsyncPostDone.
               AsyncPost( reqJson);
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        /// <summary>
        /// Synchronous counterpart of AsyncReportPost that waits for the reply. It returns the new
        /// record id, read from _id as in AddEntity.
        /// </summary>
        public long AddReportEntity(int tableId, Dictionary<string, string> fields )
        {
            var model = new SingleEntityModel
            {
                TableId = tableId.ToString(),
                Fields = fields
            };

            var reqJson = JsonSerializer.Serialize(model);
            try
            {
                // Uses the fixed report authorization, so no access token or active state is
                // needed.
                var jsonResponse = Post(ApiBase + "/data/report", reqJson, CreateReportAuthenticationInfo());
                var deserializedObj = JSonDeserializer.Deserialize(jsonResponse);
                var entityId = (deserializedObj as Dictionary<string, object>)["_id"].ToString();
                return long.Parse(entityId);
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        #region Tables

        /// <summary>
        /// Cache behind Tables, where null means not loaded. GetTables fills it, and Close,
        /// CreateTable and UpdateTable reset it to null.
        /// </summary>
        MyCloudDataTableCollection tables;

        /// <summary>
        /// The first read loads the list, which needs an active session and one request; later
        /// reads return the cached collection until it is reset. Hidden from the property grid and
        /// from designer serialization.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public MyCloudDataTableCollection Tables
        {
            get
            {
                if (tables == null)
                {
                    tables = GetTables();
                }
                return tables;
            }
        }

        /// <summary>
        /// Always fetches from the server, converts each TableModel to MyCloudDataTable and
        /// replaces the cache, so calling it also refreshes Tables.
        /// </summary>
        public MyCloudDataTableCollection GetTables()
        {
            RequiredActiveState();

            try
            {
                var jsonResponse = Get(ApiBase + "/schema/table", CreateAuthenticatedRequestInfo());

                var models = JsonComponentUtil.LoadFromJson<IEnumerable<TableModel>>(jsonResponse);

                var collection = new MyCloudDataTableCollection();
                foreach (var model in models)
                {
                    collection.Add((MyCloudDataTable)model);
                }

                // The cache is replaced only after every model converted, so a failure partway
                // leaves the previous value in place.
                tables = collection;
                return collection;
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        /// <summary>
        /// Ordinal, case-insensitive name match over the cached list. It returns null when nothing
        /// matches and the first match when names differ only in case.
        /// </summary>
        public MyCloudDataTable GetTableByName(string tableName)
        {
           return this.Tables.FirstOrDefault(table => String.Equals(table.TableName,tableName, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Linear search of the cached list; null for an unknown id.
        /// </summary>
        public MyCloudDataTable GetTableById(int tableId)
        {
            return this.Tables.FirstOrDefault(table => table.TableId == tableId);
        }

        /// <summary>
        /// Creates a table by name and returns it from the refreshed table list.
        /// </summary>
        public MyCloudDataTable CreateTable(string tableName)
        {
            RequiredActiveState();
            // Resetting the cache before the post makes the GetTableById call below reload the
            // list so it can include the new table.
            tables = null;

            var newTableModel = new NewTableModel
            {
                TableName = tableName
            };
            var jsonObj = JsonComponentUtil.GetJsonFrom(newTableModel, false);

            try
            {
                var jsonResponse = Post(ApiBase + "/schema/table", jsonObj, CreateAuthenticatedRequestInfo());

                var model = JsonComponentUtil.LoadFromJson<TableModel>(jsonResponse);
                // A reply with TableId 0 is treated as failure and raised as a plain Exception.
                if (model.TableId == 0)
                {
                    throw new Exception("failed to create table");
                }
                // Returns null if the reloaded list does not contain the new id.
                return GetTableById(model.TableId);
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }


        /// <summary>
        /// Deletes a table by id through the schema endpoint. The cached list is not reset here, so
        /// Tables keeps its current contents until GetTables, Close, CreateTable or UpdateTable
        /// changes them.
        /// </summary>
        public void DeleteTable(int tableId)
        {
            RequiredActiveState();
            var parameters = new RequestParameters();

            parameters["tableid"] = tableId.ToString();
            var uri = ApiBase + "/schema/table?" + parameters.Text;

            try
            {
                Delete(uri, requestInfo: CreateAuthenticatedRequestInfo());
            }

            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        /// <summary>
        /// Renames a table by PUT of its id and name.
        /// </summary>
        public void UpdateTable(MyCloudDataTable table)
        {
            RequiredActiveState();
            // Reset first so the next Tables read reloads the names.
            tables = null;
            var model = new UpdateTableModel
            {
                TableName = table.TableName,
                TableId = table.TableId.ToString(),

            };
            var jsonObj = JsonComponentUtil.GetJsonFrom(model, false);

            try
            {
                Put(ApiBase + "/schema/table", jsonObj, CreateAuthenticatedRequestInfo());
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }

        }

        /// <summary>
        /// Sends DELETE for all records of the table to the data endpoint, the path
        /// UpdateAllEntities targets with PUT; DeleteTable targets the schema endpoint instead.
        /// </summary>
        public void TruncateTable(int tableId)
        {
            RequiredActiveState();
            var parameters = new RequestParameters();

            parameters["tableid"] = tableId.ToString();

            try
            {
                var uri = ApiBase + "/data/table/all?" + parameters.Text;
                Delete(uri, requestInfo: CreateAuthenticatedRequestInfo());
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        #endregion

        #region MetaData

        /// <summary>
        /// Fetches and parses the table's field definitions on every call with no caching.
        /// AddEntity, UpdateEntity and GetFieldsToUpdate each cost one extra request through it.
        /// </summary>
        public MyCloudDataTableMetaData GetTableMetaData(int tableId)
        {
            RequiredActiveState();

            try
            {
                var jsonResponse = Get(ApiBase + String.Format("/schema/table/field?tableid={0}", tableId), CreateAuthenticatedRequestInfo());

                var serializer = new MyCloudDataMetaDataSerializer();
                return serializer.Parse(tableId, jsonResponse);
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        /// <summary>
        /// Adds a field to the data table
        /// </summary>
        public void AddMetaDataField(BRIRENEX.Cloud.MyCloudData.MetaData.MyCloudDataFieldMetaData fieldToAdd)
        {
            RequiredActiveState();

            // A new field is created in two requests. First the name, the type as a string and the
            // maximum size are posted; then UpdateExtraMetaData posts the label, limits and other
            // settings.
            var newFieldModel = new NewFieldMetaDataModel
            {
                TableId = fieldToAdd.TableId.ToString(), //This value must be string, intead of int
                FieldName = fieldToAdd.FieldName,
                DataType = fieldToAdd.DataType.GetStringValue(),
                Length = fieldToAdd.MaxSize.ToString()
            };
       
            try
            {
                var jsonObj = JsonComponentUtil.GetJsonFrom(newFieldModel, false);
                Post(ApiBase + "/schema/table/field", jsonObj, CreateAuthenticatedRequestInfo());
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }

            // Reached only if the create request succeeded. If this second request fails, the
            // field already exists without its extra settings.
            UpdateExtraMetaData(fieldToAdd);
        }

        /// <summary>
        /// Deletes one field identified by table id and field name in the query string.
        /// </summary>
        public void DeleteMetaDataField(int tableId, string fieldName)
        {
            RequiredActiveState();

            try
            {
                Delete(ApiBase + String.Format("/schema/table/field?tableid={0}&fieldname={1}", tableId, fieldName), requestInfo: CreateAuthenticatedRequestInfo());
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        /// <summary>
        /// OriginalFieldName picks the existing field and FieldName gives its new name, so a rename
        /// and a type or size change go in one PUT.
        /// </summary>
        public void UpdateMetaDataField(BRIRENEX.Cloud.MyCloudData.MetaData.MyCloudDataFieldMetaData metaData)
        {
            RequiredActiveState();
            // The extra settings that follow are sent under the new FieldName, so the rename must
            // come first.
            var updateModel = new UpdateFieldMetaDataModel
            {
                TableId = metaData.TableId.ToString(),
                NewName = metaData.FieldName,
                OldName = metaData.OriginalFieldName,
                Datatype = metaData.DataType.GetStringValue(),
                Length = metaData.MaxSize.ToString()
            };
            try
            {
                var jsonObj = JsonComponentUtil.GetJsonFrom(updateModel, false);
                Put(ApiBase + "/schema/table/field", jsonObj, CreateAuthenticatedRequestInfo());
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }

            UpdateExtraMetaData(metaData);
        }

        /// <summary>
        /// Posts the field's extra settings in one request. Nullable dates become invariant-culture
        /// strings in the format shown and nullable booleans become lowercase true or false. Unset
        /// values of either kind go as null.
        /// </summary>
        public void UpdateExtraMetaData(BRIRENEX.Cloud.MyCloudData.MetaData.MyCloudDataFieldMetaData metaData)
        {
            RequiredActiveState();
            // TypedFieldType is sent as a nullable integer, and the typed-value list always starts
            // empty instead of null.
            var updateModel = new UpdateExtraMetaDataModel
            {
                TableId = metaData.TableId.ToString(),
                Fieldname = metaData.FieldName,
                Fieldlabel = metaData.LabelText,
                FieldDefaultValue = metaData.DefaultValue,
                Fieldwidth = metaData.Width,
                Fieldorder = metaData.Order,
                Fieldmask = metaData.Mask,
                Fieldmin = metaData.Minimum,
                Fieldmax = metaData.Maximum,
                Fieldmindate = metaData.MinimumDate.HasValue ? metaData.MinimumDate.Value.ToString("yyyy-MM-ddTHH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) : null,
                Fieldmaxdate = metaData.MaximumDate.HasValue ? metaData.MaximumDate.Value.ToString("yyyy-MM-ddTHH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) : null,
                Fieldvisible = metaData.IsVisible.HasValue ? metaData.IsVisible.ToString().ToLowerInvariant() : null,
                Fieldenabled = metaData.IsEnabled.HasValue ? metaData.IsEnabled.ToString().ToLowerInvariant() : null,
                Fieldrequired = metaData.IsRequired.HasValue ? metaData.IsRequired.ToString().ToLowerInvariant() : null,
                Fielddescription = metaData.Description,
                Fieldlookuptable = metaData.LookupTable,
                Fieldlookupfield = metaData.LookupField,
                Fieldlookupkeyfield = metaData.LookupKeyField,
                Fieldtypedfield = metaData.TypedFieldType != null ? (int?)metaData.TypedFieldType: null,
                Fieldtypedvalues = new List<ServiceModel.MetaData.TypedValue>()
            };
            // Copies each typed value's data and display parts into the wire model; with none, the
            // empty list is sent.
            if (metaData.TypedValues != null && metaData.TypedValues.Any())
            {
                foreach (var typedValue in metaData.TypedValues)
                {
                    updateModel.Fieldtypedvalues.Add(new ServiceModel.MetaData.TypedValue
                    {
                        DataValue = typedValue.DataValue,
                        DisplayValue = typedValue.DisplayValue
                    });
                }
            }

            try
            {
                var jsonObj = JsonComponentUtil.GetJsonFrom(updateModel, false);
                Post(ApiBase + "/schema/table/metadata", jsonObj, CreateAuthenticatedRequestInfo());
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        #endregion

        #region users

        /// <summary>
        /// Gets the user endpoint with the current token and converts the UserModel reply to
        /// MyCloudDataUser.
        /// </summary>
        public MyCloudDataUser GetCurrentUser()
        {
            RequiredActiveState();

            try
            {
                var jsonResponse = Get(ApiBase + "/user", CreateAuthenticatedRequestInfo());

                return (MyCloudDataUser)JsonComponentUtil.LoadFromJson<UserModel>(jsonResponse);
            }
            catch (Exception exc)
            {
                var cloudWebException = exc as CloudWebException;
                if (cloudWebException != null)
                {
                    throw new MyCloudDataException(JsonComponentUtil.LoadFromJson<MyCloudDataApiError>(cloudWebException.Response).Message);
                }
                throw;
            }
        }

        #endregion
    }
}
