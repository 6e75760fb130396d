/*
 * Unit tests for the library's vCard and iCalendar reader and writer and for its HTTP cloud
 * clients, all run without outside services. The format tests load text with Load, check the
 * parsed members, write it again with Save and assert on exact CRLF-ended lines. This shows that
 * escaping, line folding, parameters and extension properties survive a round trip. The HTTP tests
 * point a CloudBase subclass or a storage client at an HttpListener on 127.0.0.1. ServeJson
 * answers a fixed list of requests with canned JSON on a background task and records each request,
 * so tests can check paths, queries, authorization headers and bodies after the client returns.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using BRIRENEX.Cloud.Authentication;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Cloud.Box;
using BRIRENEX.Cloud.Dropbox;
using BRIRENEX.Cloud.GoogleCalendar;
using BRIRENEX.Cloud.GoogleDrive;
using BRIRENEX.Cloud.OneDrive;
using BRIRENEX.Common.AntiFreeze;
using BRIRENEX.vFormats;
using Xunit;

namespace Fenvalix.Tests
{
    public class BrirenexTests
    {
        /// <summary>
        /// Writes the format to memory and decodes the bytes as UTF-8, so tests can search the
        /// result for whole lines.
        /// </summary>
        private static string Save(vFormat format)
        {
            using (var stream = new MemoryStream())
            {
                format.SaveToStream(stream);
                return Encoding.UTF8.GetString(stream.ToArray());
            }
        }

        /// <summary>
        /// Creates an empty instance of the format type and fills it by parsing the UTF-8 bytes of
        /// the given text.
        /// </summary>
        private static T Load<T>(string text) where T : vFormat, new()
        {
            var format = new T();
            format.LoadFromStream(new MemoryStream(Encoding.UTF8.GetBytes(text)));
            return format;
        }

        [Fact]
        public void VCard_ReadsContactAndWritesItBack()
        {
            // The input covers a TYPE list with pref, a phone with two types, a structured address
            // and an X- extension property.
            var card = Load<vCard>("BEGIN:VCARD\r\nVERSION:3.0\r\nUID:42\r\nFN:Ann Lee\r\nN:Lee;Ann;;;\r\n" +
                                   "EMAIL;TYPE=INTERNET,pref:ann@example.org\r\nTEL;TYPE=work,voice:+1 555 0100\r\n" +
                                   "ADR;TYPE=home:;;1 Main St;Springfield;;12345;USA\r\nX-NOTE:kept\r\nEND:VCARD\r\n");

            vContact contact = card.Contacts.Single();
            Assert.Equal(vCardVersion.v30, card.vCardVersion);
            Assert.Equal("Ann Lee", contact.FullName);
            Assert.Equal("Lee", contact.LastName);
            Assert.Equal("Ann", contact.FirstName);
            Assert.Equal("ann@example.org", contact.Emails[0].EmailAddress);
            // The pref entry in the email's TYPE list is read as the Preferred flag, not as an
            // address type.
            Assert.True(contact.Emails[0].Preferred);
            // The two phone types work and voice are combined into one flags value.
            Assert.Equal(vPhoneTypes.Work | vPhoneTypes.Voice, contact.Phones[0].PhoneType);
            Assert.Equal("Springfield", contact.Addresses[0].City);
            Assert.Equal(vAddressType.Home, contact.Addresses[0].AddressType);

            string text = Save(card);
            // N is written back with all five components in family;given order, with empty
            // components kept as empty fields.
            Assert.Contains("\r\nN:Lee;Ann;;;\r\n", text);
            vContact again = Load<vCard>(text).Contacts.Single();
            Assert.Equal("42", again.Id);
            Assert.Equal("Ann", again.FirstName);
            Assert.Equal("+1 555 0100", again.Phones[0].PhoneNumber);
            Assert.Equal("1 Main St", again.Addresses[0].Street);
            // The unknown X-NOTE property is not dropped; it survives as an extension property
            // with its value.
            Assert.Equal("kept", again.vProperties.xProperties.Single().Value);
        }

        [Fact]
        public void VCard_MailingLabelIsWrittenAsItsText()
        {
            var card = new vCard();
            vCardAddress address = card.Contacts.Add().Addresses.Add();
            address.City = "Springfield";
            // The label spans two lines joined by Environment.NewLine; it must be written as one
            // quoted LABEL parameter with an escaped \n between the lines.
            address.MailingLabel.Text = "1 Main St." + Environment.NewLine + "Springfield";

            Assert.Contains("LABEL=\"1 Main St.\\nSpringfield\"", Save(card));
        }

        [Fact]
        public void VCard_MailingLabelReadsBackAndIsWrittenAgain()
        {
            string text = "BEGIN:VCARD\r\nVERSION:4.0\r\nUID:l\r\nFN:Ann Lee\r\nN:Lee;Ann;;;\r\n" +
                          "ADR;LABEL=\"1 Main St.\\nSpringfield\":;;1 Main St;Springfield;;;\r\nEND:VCARD\r\n";
            var card = Load<vCard>(text);

            // Reading splits the label at the escaped \n, so the label compares equal to an array
            // of its two lines.
            Assert.Equal(new[] { "1 Main St.", "Springfield" }, card.Contacts.Single().Addresses[0].MailingLabel);
            Assert.Contains("LABEL=\"1 Main St.\\nSpringfield\"", Save(card));
        }

        [Fact]
        public void VCard21_WritesBareTypeParameters()
        {
            // The version is set on both the card and its contact, because this test sets each of
            // them to 2.1.
            var card = new vCard { vCardVersion = vCardVersion.v21 };
            vContact contact = card.Contacts.Add();
            contact.vCardVersion = vCardVersion.v21;
            contact.FullName = "Bob";
            vCardPhone phone = contact.Phones.Add();
            phone.PhoneNumber = "123";
            phone.PhoneType = vPhoneTypes.Home | vPhoneTypes.Pref;

            string text = Save(card);

            Assert.Contains("VERSION:2.1\r\n", text);
            // Version 2.1 writes types as bare parameters such as HOME;PREF instead of TYPE=, and
            // reading them back gives the same flags.
            Assert.Contains("TEL;HOME;PREF:123\r\n", text);
            Assert.Equal(vPhoneTypes.Home | vPhoneTypes.Pref, Load<vCard>(text).Contacts[0].Phones[0].PhoneType);
        }

        [Fact]
        public void VCalendar_ReadsEventAndWritesItBack()
        {
            var calendar = Load<VCalendar>("BEGIN:VCALENDAR\r\nVERSION:2.0\r\nPRODID:-//test//EN\r\nBEGIN:VEVENT\r\n" +
                "UID:ev1\r\nDTSTART;TZID=Europe/Berlin:20240102T090000\r\nDTEND:20240102T100000Z\r\n" +
                "SUMMARY:Family meeting\r\nRRULE:FREQ=DAILY;INTERVAL=2;BYMONTH=1\r\n" +
                "BEGIN:VALARM\r\nACTION:DISPLAY\r\nTRIGGER:-PT15M\r\nDESCRIPTION:Soon\r\nEND:VALARM\r\nEND:VEVENT\r\nEND:VCALENDAR\r\n");

            vEvent ev = calendar.VEvents.Single();
            Assert.Equal("ev1", ev.Id);
            // A TZID start keeps the wall-clock time and the zone name separately; the Z suffix on
            // DTEND instead gives a value of Utc kind.
            Assert.Equal(new DateTime(2024, 1, 2, 9, 0, 0), ev.DtStart);
            Assert.Equal("Europe/Berlin", ev.vDtStart.TimeZone);
            Assert.Equal(DateTimeKind.Utc, ev.DtEnd.Value.Kind);
            Assert.Equal("Family meeting", ev.Summary);
            Assert.Equal(vCalendarRecurrenceFrequency.Daily, ev.RecurrenceRules[0].Frequency);
            Assert.Equal(2, ev.RecurrenceRules[0].Interval);
            // The alarm trigger is kept as its raw duration text, -PT15M.
            Assert.Equal("-PT15M", ev.Alarms.Single().Trigger.Value);

            string text = Save(calendar);
            Assert.StartsWith("BEGIN:VCALENDAR\r\n", text);
            // Both date forms are written back exactly as they were read: TZID with a local time,
            // and UTC with Z.
            Assert.Contains("DTSTART;TZID=Europe/Berlin:20240102T090000\r\n", text);
            Assert.Contains("DTEND:20240102T100000Z\r\n", text);
            vEvent again = Load<VCalendar>(text).VEvents.Single();
            Assert.Equal("Soon", again.Alarms[0].Description.Text);
            Assert.Equal(new[] { 1 }, again.RecurrenceRules[0].ByMonth);
        }

        [Fact]
        public void RecurrenceRule_ReadsAndWritesWeekly()
        {
            var calendar = Load<VCalendar>("BEGIN:VCALENDAR\r\nBEGIN:VEVENT\r\nUID:w\r\nRRULE:FREQ=WEEKLY;BYDAY=MO\r\nEND:VEVENT\r\nEND:VCALENDAR\r\n");
            // The loaded BYDAY=MO rule parses as weekly; below, a second rule is added to the same
            // event.
            Assert.Equal(vCalendarRecurrenceFrequency.Weekly, calendar.VEvents[0].RecurrenceRules[0].Frequency);

            vRecur rule = calendar.VEvents[0].RecurrenceRules.Add();
            rule.Frequency = vCalendarRecurrenceFrequency.Weekly;
            rule.Interval = 2;

            // The new rule writes FREQ first and INTERVAL after it.
            Assert.Contains("RRULE:FREQ=WEEKLY;INTERVAL=2\r\n", Save(calendar));
        }

        [Fact]
        public void RecurrenceRule_WithNoPartsYetIsSavedWithoutIt()
        {
            var calendar = new VCalendar();
            vEvent ev = calendar.VEvents.Add();
            ev.Id = "n";
            // A rule with no frequency or parts set is left out of the output entirely.
            ev.RecurrenceRules.Add();

            Assert.DoesNotContain("RRULE", Save(calendar));
        }

        [Fact]
        public void RecurrenceDates_AreReadAndWrittenBack()
        {
            var calendar = Load<VCalendar>("BEGIN:VCALENDAR\r\nBEGIN:VEVENT\r\nUID:r\r\nRDATE:20240105T090000Z\r\nEND:VEVENT\r\nEND:VCALENDAR\r\n");

            // An RDATE with Z is read as a value with the same time of day, and is written back
            // with the Z.
            Assert.Equal(new DateTime(2024, 1, 5, 9, 0, 0), calendar.VEvents[0].RecurrenceDates.Single().DateTimeValue);
            Assert.Contains("\r\nRDATE:20240105T090000Z\r\n", Save(calendar));
        }

        [Fact]
        public void Classification_IsReadAndWrittenBack()
        {
            var calendar = Load<VCalendar>("BEGIN:VCALENDAR\r\nBEGIN:VEVENT\r\nUID:p\r\nCLASS:PRIVATE\r\nEND:VEVENT\r\nEND:VCALENDAR\r\n");

            // CLASS:PRIVATE maps to the Private member and is written back in upper case.
            Assert.Equal(vRecurringClass.Private, calendar.VEvents[0].Classification);
            Assert.Contains("\r\nCLASS:PRIVATE\r\n", Save(calendar));
        }

        [Fact]
        public void Related_IsReadAndWrittenBack()
        {
            var calendar = Load<VCalendar>("BEGIN:VCALENDAR\r\nBEGIN:VEVENT\r\nUID:p\r\nRELATED:parent-1\r\nEND:VEVENT\r\nEND:VCALENDAR\r\n");

            Assert.Equal("parent-1", calendar.VEvents[0].Related);
            Assert.Contains("\r\nRELATED:parent-1\r\n", Save(calendar));
        }

        [Fact]
        public void RecurrenceRule_WeekStartDayIsReadAndWrittenBack()
        {
            var calendar = Load<VCalendar>("BEGIN:VCALENDAR\r\nBEGIN:VEVENT\r\nUID:k\r\nRRULE:FREQ=WEEKLY;WKST=MO;BYDAY=TU\r\nEND:VEVENT\r\nEND:VCALENDAR\r\n");

            // WKST=MO is stored in WeekDay as the integer value of DayOfWeek.Monday.
            Assert.Equal((int)DayOfWeek.Monday, calendar.VEvents[0].RecurrenceRules[0].WeekDay);
            Assert.Contains("WKST=MO", Save(calendar));
        }

        [Fact]
        public void LongLines_AreFoldedAndUnfolded()
        {
            var calendar = new VCalendar();
            vEvent ev = calendar.VEvents.Add();
            ev.Id = "x";
            ev.Summary = new string('a', 200);

            string text = Save(calendar);

            // Every physical line, including the empty piece after the final CRLF, must be at most
            // 75 characters long.
            Assert.All(text.Split(new[] { "\r\n" }, StringSplitOptions.None), line => Assert.True(line.Length <= 75));
            // A continuation line starts with a single space; loading removes the fold and
            // restores all 200 characters.
            Assert.Contains("\r\n a", text);
            Assert.Equal(new string('a', 200), Load<VCalendar>(text).VEvents[0].Summary);
        }

        [Fact]
        public void Text_IsEscapedAndUnescaped()
        {
            var calendar = new VCalendar();
            vEvent ev = calendar.VEvents.Add();
            ev.Id = "x";
            // A comma, a semicolon and a backslash must each be written with a preceding backslash
            // and restored on reading.
            ev.Summary = "Smith, John; notes\\here";

            string text = Save(calendar);

            Assert.Contains("SUMMARY:Smith\\, John\\; notes\\\\here\r\n", text);
            Assert.Equal("Smith, John; notes\\here", Load<VCalendar>(text).VEvents[0].Summary);
            // An escaped \n in DESCRIPTION splits the description into separate lines.
            Assert.Equal(new[] { "line1", "line2" },
                Load<VCalendar>("BEGIN:VCALENDAR\r\nBEGIN:VEVENT\r\nDESCRIPTION:line1\\nline2\r\nEND:VEVENT\r\nEND:VCALENDAR\r\n").VEvents[0].Description);
        }

        [Fact]
        public void RequestStatus_ReadsEveryLineAndWritesThemBack()
        {
            // There are two REQUEST-STATUS lines; the second has a third field that itself
            // contains a colon.
            var calendar = Load<VCalendar>("BEGIN:VCALENDAR\r\nBEGIN:VEVENT\r\nUID:r\r\nREQUEST-STATUS:2.0;Success\r\n" +
                                           "REQUEST-STATUS:3.1;Invalid property value;DTSTART:96-Apr-01\r\nEND:VEVENT\r\nEND:VCALENDAR\r\n");

            // Each line is kept in order as its raw value, with semicolons and the colon left
            // untouched.
            Assert.Equal(new[] { "2.0;Success", "3.1;Invalid property value;DTSTART:96-Apr-01" },
                calendar.VEvents[0].RequestStatus.Select(s => s.Value));
            string text = Save(calendar);
            Assert.Contains("\r\nREQUEST-STATUS:2.0;Success\r\nREQUEST-STATUS:3.1;Invalid property value;DTSTART:96-Apr-01\r\n", text);
        }

        [Fact]
        public void Dates_KeepDateOnlyValuesAndRecurrenceDaySigns()
        {
            var calendar = Load<VCalendar>("BEGIN:VCALENDAR\r\nBEGIN:VEVENT\r\nUID:d\r\nDTSTART;VALUE=DATE:20240229\r\n" +
                                           "RRULE:FREQ=MONTHLY;BYDAY=-1SU\r\nEND:VEVENT\r\nEND:VCALENDAR\r\n");
            vEvent ev = calendar.VEvents[0];
            // VALUE=DATE gives a date at midnight, and the write below keeps the VALUE=DATE form.
            Assert.Equal(new DateTime(2024, 2, 29), ev.DtStart);
            // In BYDAY=-1SU the signed ordinal -1 is kept in Day, apart from the weekday.
            Assert.Equal(-1, ev.RecurrenceRules[0].ByDay[0].Day);

            ev.RecurrenceRules[0].ByDay.Add(new VDay { Day = 2, DayOfWeek = DayOfWeek.Monday });
            string text = Save(calendar);

            Assert.Contains("DTSTART;VALUE=DATE:20240229\r\n", text);
            // The added day 2 Monday is appended after -1SU with a comma, and the sign of -1 is
            // preserved.
            Assert.Contains("BYDAY=-1SU,2MO", text);
        }

        /// <summary>
        /// A plain client of the cloud base: the service classes derive from CloudBase the same way.
        /// </summary>
        private class LoopbackCloud : CloudBase
        {
            /// <summary>
            /// Points the client at the given address and uses Basic authentication with the fixed
            /// user ann and password secret.
            /// </summary>
            public LoopbackCloud(string url)
            {
                Url = url;
                Authenticator = new BasicAuthentication(this);
                ((ICloudBase)this).Username = "ann";
                ((ICloudBase)this).Password = "secret";
            }
        }

        [Fact]
        public async Task CloudBase_SendsRequestWithMethodUrlAuthorizationAndBody()
        {
            // HttpListener here does not answer "Expect: 100-continue", so the client must not wait for it.
            ServicePointManager.Expect100Continue = false;
            // Picks a random port from 20000 up to 39999 for the listener prefix.
            int port = new Random().Next(20000, 40000);
            string prefix = "http://127.0.0.1:" + port + "/dav/";
            using (var listener = new HttpListener())
            {
                listener.Prefixes.Add(prefix);
                listener.Start();
                // The listener starts waiting before the client sends, so the request is accepted
                // as soon as it arrives.
                Task<HttpListenerContext> pending = listener.GetContextAsync();
                var cloud = new LoopbackCloud(prefix);
                // Post blocks until the reply, so it runs on a pool thread while this test answers
                // it.
                Task<string> call = Task.Run(() => cloud.Post("contacts/list", "<propfind/>",
                    new HttpRequestInfo { ContentType = "text/xml" }));

                HttpListenerContext context = await pending;
                // Reads the whole body before replying, so it can be compared after the call
                // returns.
                string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                byte[] reply = Encoding.UTF8.GetBytes("<multistatus/>");
                context.Response.OutputStream.Write(reply, 0, reply.Length);
                // Closing the response completes the client's Post, which returns the reply text.
                context.Response.Close();

                Assert.Equal("<multistatus/>", await call);
                Assert.Equal("POST", context.Request.HttpMethod);
                // The relative path contacts/list is resolved under the /dav/ prefix.
                Assert.Equal("/dav/contacts/list", context.Request.Url.AbsolutePath);
                // The Basic header is the base64 encoding of user:password.
                Assert.Equal("Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes("ann:secret")), context.Request.Headers["Authorization"]);
                // Uses StartsWith because a charset parameter may follow the media type.
                Assert.StartsWith("text/xml", context.Request.ContentType);
                Assert.Equal("<propfind/>", body);
            }
        }

        [Fact]
        public void RequestParameters_BuildQueryAndMultipartBody()
        {
            // The parameters are form-encoded in insertion order: a space becomes %20 and &
            // becomes %26, and pairs are joined with &.
            var parameters = new RequestParameters { ["id"] = "7", ["name"] = "a b&c" };
            Assert.Equal("id=7&name=a%20b%26c", parameters.Text);

            var upload = new RequestParameters();
            upload.AddStream("file", "photo.jpg", new MemoryStream(Encoding.UTF8.GetBytes("DATA")), "image/jpeg");
            string body = new StreamReader(upload.Stream).ReadToEnd();
            // The boundary is read from ContentType after the fixed multipart/form-data prefix.
            string boundary = upload.ContentType.Substring("multipart/form-data; boundary=".Length);

            // The part layout: boundary line, Content-Disposition with name and filename,
            // Content-Type, a blank line, the data, then CRLF.
            Assert.Contains("--" + boundary + "\r\nContent-Disposition: form-data; name=\"file\"; filename=\"photo.jpg\"\r\nContent-Type: image/jpeg\r\n\r\nDATA\r\n", body);
            // The body must end with the closing boundary, which has -- after it.
            Assert.EndsWith("--" + boundary + "--\r\n", body);
        }

        [Fact]
        public void GoogleCalendar_OAuthBuildsSignInUrlAndSignsRequests()
        {
            var calendar = new GoogleCalendar();
            OAuth oauth = calendar.Authenticator;
            oauth.OAuthApplication.Key = "app-key";

            // Opening without tokens throws an OAuthException whose message contains the sign-in
            // URL the user has to visit.
            Exception error = Assert.Throws<OAuthException>(() => calendar.Open());
            Assert.Contains(oauth.AuthorizationRequestUrl, error.Message);
            // The redirect address is percent-encoded inside the query, and the client id comes
            // from the application key set above.
            Assert.StartsWith("https://accounts.google.com/o/oauth2/auth?client_id=app-key&redirect_uri=http%3A%2F%2F127.0.0.1%2F&response_type=code", oauth.AuthorizationRequestUrl);
            Assert.Contains("&scope=https%3A%2F%2Fwww.googleapis.com%2Fauth%2Fuserinfo.email+", oauth.AuthorizationRequestUrl);

            // SetTokens parses a form-encoded token string; the %20 in the access token is stored
            // as a space.
            oauth.SetTokens("access_token=tok%201&refresh_token=r");
            string url = "https://www.googleapis.com/calendar/v3/users/me/calendarList";
            Stream body = null;
            var info = new HttpRequestInfo();
            ((IAuthenticator)oauth).RequestAuthentication("GET", ref url, ref body, null, info);

            // The stored token tok 1 is written back into the query form-encoded as tok+1.
            Assert.Equal("https://www.googleapis.com/calendar/v3/users/me/calendarList?access_token=tok+1&key=app-key", url);
            Assert.Equal("tok 1", oauth.GetValues("access_token"));
        }

        // The storage clients, pointed at a listener on 127.0.0.1 instead of the service.
        private class LoopbackBox : BoxDrive { public LoopbackBox(string url) { Url = url; UploadUrl = url; } }
        private class LoopbackOneDrive : OneDrive { public LoopbackOneDrive(string url) { Url = url; } }
        private class LoopbackDropbox : Dropbox { public LoopbackDropbox(string url) { Url = url; } }
        private class LoopbackGoogleDrive : GoogleDrive { public LoopbackGoogleDrive(string url) { Url = url; } }

        /// <summary>
        /// Answers each request with the JSON given for "METHOD /path" (in order for repeats) while
        /// the client runs; gives "METHOD /path?query Authorization[ body]" of each request.
        /// </summary>
        private static List<string> ServeJson(string root, string[][] replies, Action<string> client)
        {
            // Process-wide setting, so clients send request bodies at once; HttpListener does not
            // answer Expect: 100-continue.
            ServicePointManager.Expect100Continue = false;
            var requests = new List<string>();
            using (var listener = new HttpListener())
            {
                listener.Prefixes.Add(root);
                listener.Start();
                // The server loop handles exactly as many requests as there are replies, while the
                // client runs on the calling thread. The loop then gets up to 10 s to finish.
                Task server = Task.Run(() =>
                {
                    foreach (string[] reply in replies)
                    {
                        // GetContext blocks until the next request arrives.
                        HttpListenerContext context = listener.GetContext();
                        string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                        // The record unescapes path and query and appends the body only when it is
                        // not empty. A request with no Authorization header is therefore recorded
                        // as "GET /live/me?access_token=tok " with a trailing space.
                        requests.Add(context.Request.HttpMethod + " " + Uri.UnescapeDataString(context.Request.Url.PathAndQuery) + " " + context.Request.Headers["Authorization"] + (body.Length > 0 ? " " + body : ""));
                        // The reply matches only when the method and the escaped path, without the
                        // query, equal reply[0]; otherwise the reply is {}. That is why the keys
                        // use escaped forms such as My%20Photos.
                        byte[] bytes = Encoding.UTF8.GetBytes(context.Request.HttpMethod + " " + context.Request.Url.AbsolutePath == reply[0] ? reply[1] : "{}");
                        context.Response.ContentType = "application/json";
                        context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                        context.Response.Close();
                    }
                });
                client(root);
                server.Wait(10000);
            }
            return requests;
        }

        private static string Root(string name)
        {
            return "http://127.0.0.1:" + new Random().Next(20000, 40000) + "/" + name + "/";
        }

        [Fact]
        public void BoxDrive_OpensAccountListsRootFolderAndUploadsFile()
        {
            // These locals are assigned inside the client lambda and checked after ServeJson
            // returns.
            BoxItemCollection items = null;
            BoxDrive box = null;
            List<string> requests = ServeJson(Root("box"), new[]
            {
                new[] { "GET /box/users/me", "{\"type\":\"user\",\"id\":\"11\",\"name\":\"Ann\"}" },
                new[] { "GET /box/folders/0/items", "{\"total_count\":2,\"entries\":[{\"type\":\"folder\",\"id\":\"5\",\"name\":\"Photos\"},{\"type\":\"file\",\"id\":\"7\",\"name\":\"tree.ged\",\"size\":120}]}" },
                new[] { "POST /box/files/content", "{\"total_count\":1,\"entries\":[{\"type\":\"file\",\"id\":\"9\",\"name\":\"notes.txt\",\"size\":5}]}" }
            }, root =>
            {
                box = new LoopbackBox(root);
                // With the token already set, requests carry Bearer tok and no sign-in is needed.
                box.Authenticator.SetTokens("access_token=tok");
                box.Open();
                // The first folder is the account root, which has id 0 and is shown as Default.
                items = box.Folders[0].Items;
                // The inserted file is uploaded on Post as a multipart body with an attributes
                // part and a file part.
                items.InsertFile("notes.txt", new MemoryStream(Encoding.UTF8.GetBytes("hello")));
                items.Post();
            });

            Assert.Equal("Ann", box.User.Name);
            Assert.Equal("Default", box.Folders.Single().DisplayText);
            // The uploaded file is appended after the two listed entries.
            Assert.Equal(new[] { "Photos", "tree.ged", "notes.txt" }, items.Select(i => i.Name));
            Assert.Equal(new[] { ItemType.Folder, ItemType.File, ItemType.File }, items.Select(i => i.ItemType).ToArray());
            Assert.Equal(120, items[1].Size);
            // Listed items take their ParentId from the folder they were listed from, which has id
            // 0.
            Assert.Equal("0", items[1].ParentId);
            Assert.Equal("GET /box/users/me Bearer tok", requests[0]);
            // Uses StartsWith because the fields list continues past type and id.
            Assert.StartsWith("GET /box/folders/0/items?limit=1000&fields=type,id,", requests[1]);
            Assert.Equal("9", items[2].MetaData.Id);
            // After the upload, the item carries the id 9 from the server's reply and is marked
            // UpdatedInServer.
            Assert.Equal(ItemState.UpdatedInServer, items[2].ItemState);
            Assert.StartsWith("POST /box/files/content Bearer tok --", requests[2]);
            // The attributes part holds JSON with the file name and the parent folder id.
            Assert.Contains("name=\"attributes\"\r\n\r\n{\"name\":\"notes.txt\",\"parent\":{\"id\":\"0\"}}", requests[2]);
            Assert.Contains("filename=\"notes.txt\"\r\nContent-Type: application/octet-stream\r\n\r\nhello\r\n", requests[2]);
        }

        [Fact]
        public void OneDrive_OpensUserAndListsDriveFolder()
        {
            OneDrive drive = null;
            OneDriveItemCollection items = null;
            List<string> requests = ServeJson(Root("live"), new[]
            {
                new[] { "GET /live/me", "{\"id\":\"u1\",\"name\":\"Ann Lee\"}" },
                new[] { "GET /live/me/skydrive/files", "{\"data\":[{\"id\":\"folder.1\",\"name\":\"Photos\",\"type\":\"album\",\"created_time\":\"2024-01-02T03:04:05+0000\"},{\"id\":\"file.2\",\"name\":\"tree.ged\",\"type\":\"file\",\"size\":120}]}" }
            }, root =>
            {
                drive = new LoopbackOneDrive(root);
                drive.Authenticator.SetTokens("access_token=tok");
                drive.Open();
                items = ((OneDriveFolder)drive.Folders[0]).Items;
            });

            Assert.Equal("u1", drive.User.Id);
            // Only two requests are recorded, yet there are two folders, me/skydrive and
            // me/skydrive/shared, each with a Referer.
            Assert.Equal(new[] { "me/skydrive", "me/skydrive/shared" }, drive.Folders.Select(f => f.Referer));
            Assert.Equal(new[] { "Photos", "tree.ged" }, items.Select(i => i.Referer));
            Assert.Equal(new[] { ItemType.Folder, ItemType.File }, items.Select(i => i.ItemType).ToArray());
            Assert.Equal(120, items[1].Size);
            // Only the date part is compared from created_time, which carries a +0000 offset.
            Assert.Equal(new DateTime(2024, 1, 2), items[0].CreationDateTime.Value.Date);
            // The token travels in the query with no Authorization header, so each record ends
            // with a space.
            Assert.Equal(new[] { "GET /live/me?access_token=tok ", "GET /live/me/skydrive/files?access_token=tok " }, requests);
        }

        [Fact]
        public void Dropbox_OpensAccountAndBrowsesFolders()
        {
            Dropbox dropbox = null;
            DropboxItemCollection photos = null;
            DropboxItemCollection top = null;
            List<string> requests = ServeJson(Root("dbx"), new[]
            {
                new[] { "GET /dbx/account/info", "{\"uid\":\"12\",\"display_name\":\"Ann\",\"quota_info\":{\"shared\":1,\"quota\":100,\"normal\":2}}" },
                new[] { "GET /dbx/metadata/auto/", "{\"path\":\"/\",\"is_dir\":true,\"contents\":[{\"path\":\"/My Photos\",\"is_dir\":true},{\"path\":\"/tree.ged\",\"is_dir\":false,\"bytes\":120,\"rev\":\"a1\",\"modified\":\"Tue, 19 Jul 2011 21:55:38 +0000\"}]}" },
                new[] { "GET /dbx/metadata/auto/My%20Photos", "{\"path\":\"/My Photos\",\"is_dir\":true,\"contents\":[{\"path\":\"/My Photos/a.jpg\",\"is_dir\":false,\"bytes\":5}]}" }
            }, root =>
            {
                dropbox = new LoopbackDropbox(root);
                dropbox.Authenticator.SetTokens("access_token=tok");
                dropbox.Open();
                top = dropbox.Folders[0].Items;
                // Reading the subfolder's Items lists it on the server; that is the third recorded
                // request.
                photos = top[0].Items;
            });

            Assert.Equal(100, dropbox.Account.QuoteInfo.Quota);
            Assert.Equal(new[] { "My Photos", "tree.ged" }, top.Select(i => i.Name));
            Assert.Equal("a1", top[1].Revision);
            // The RFC 1123 modified text is read as the same date and time; its kind is not
            // compared.
            Assert.Equal(new DateTime(2011, 7, 19, 21, 55, 38), top[1].LastModifiedDateTime);
            Assert.Equal("/My Photos/a.jpg", photos.Single().Path);
            // Folder listings add list=true; the root path keeps its trailing slash, and the
            // recorded subfolder path shows the space unescaped.
            Assert.Equal(new[] { "GET /dbx/account/info Bearer tok", "GET /dbx/metadata/auto/?list=true Bearer tok", "GET /dbx/metadata/auto/My Photos?list=true Bearer tok" }, requests);
        }

        [Fact]
        public void GoogleDrive_ListsFolderOverAllPages()
        {
            FilesMetaDataCollection files = null;
            var drive = default(GoogleDrive);
            List<string> requests = ServeJson(Root("drive"), new[]
            {
                new[] { "GET /drive/files", "{\"nextPageToken\":\"p2\",\"items\":[{\"id\":\"f1\",\"title\":\"tree.ged\",\"mimeType\":\"text/plain\",\"fileSize\":\"120\",\"parents\":[{\"id\":\"root\"}]}]}" },
                new[] { "GET /drive/files", "{\"items\":[{\"id\":\"d1\",\"title\":\"Photos\",\"mimeType\":\"application/vnd.google-apps.folder\"}]}" }
            }, root =>
            {
                drive = new LoopbackGoogleDrive(root);
                drive.Authenticator.SetTokens("access_token=tok");
                // GetFiles follows nextPageToken: the first reply carries p2 and the second has
                // none, so exactly two requests are made. Both replies are keyed GET /drive/files
                // and are served in order.
                files = drive.GetFiles();
            });

            Assert.Equal(new[] { "tree.ged", "Photos" }, files.Select(f => f.Title));
            // IsFolder separates the folder mime type from the plain file.
            Assert.Equal(new[] { false, true }, files.Select(drive.IsFolder));
            Assert.Equal("root", files[0].FileParents.Single().Id);
            Assert.Equal("GET /drive/files?maxResults=1000&q='root' in parents and trashed=false Bearer tok", requests[0]);
            // The second page repeats the query and adds pageToken=p2.
            Assert.Equal("GET /drive/files?maxResults=1000&q='root' in parents and trashed=false&pageToken=p2 Bearer tok", requests[1]);
        }

        /// <summary>
        /// Stands for a window's message loop under the anti-freeze: the first DoEvents handles one
        /// click.
        /// </summary>
        private class ClickDuringWait : IAntiFreezeBase
        {
            /// <summary>
            /// A one-shot click that the next DoEvents runs.
            /// </summary>
            public Action Click;
            public bool ShowWaitingPanel { get; set; }
            /// <summary>
            /// Takes Click and clears it before invoking it, so only the first DoEvents runs the
            /// click and a nested DoEvents during the click's own request does nothing.
            /// </summary>
            public void DoEvents() { Action click = Click; Click = null; click?.Invoke(); }
            public void BeginWork(CloudBase parent) { }
            public void EndWork(CloudBase parent) { }
            public void WorkingProgress(HttpWorkType worktype, HttpRequestContext requestcontext, long workcount, long contentlength) { }
        }

        [Fact]
        public void CloudBase_RequestFromAClickHandledWhileAnotherWaitsIsAnswered()
        {
            // The click handled in DoEvents sends a second request on the same client, as a
            // button's handler would while the first request's waiting panel is shown.
            string first = null, second = null;
            List<string> requests = ServeJson(Root("af"), new[]
            {
                new[] { "POST /af/a", "{}" },
                new[] { "POST /af/b", "{}" }
            }, root =>
            {
                var cloud = new LoopbackCloud(root);
                // The click sends a second Post on the same client while the first Post is still
                // waiting.
                cloud.AntiFreeze = new ClickDuringWait { Click = () => second = cloud.Post("b", "2") };
                Task call = Task.Run(() => first = cloud.Post("a", "1"));
                // The 10 s wait fails the test instead of hanging if either request is never
                // answered.
                Assert.True(call.Wait(10000));
            });

            Assert.Equal("{}", first);
            Assert.Equal("{}", second);
            string auth = " Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes("ann:secret"));
            // The records are sorted, so the check doesn't depend on which request the listener
            // took first; each record has the Basic header and the body.
            Assert.Equal(new[] { "POST /af/a" + auth + " 1", "POST /af/b" + auth + " 2" }, requests.OrderBy(r => r));
        }

        [Fact]
        public void VCard_NameWithQuotesReadsBackUnchanged()
        {
            var card = new vCard();
            vContact contact = card.Contacts.Add();
            contact.Id = "q1";
            contact.FirstName = "Robert \"Bob\"";
            contact.LastName = "Lee";

            // Double quotes inside a name must survive a write and a read unchanged.
            Assert.Equal("Robert \"Bob\"", Load<vCard>(Save(card)).Contacts.Single().FirstName);
        }

        /// <summary>
        /// Exposes the protected GetCalendarData so the test can see the request body built for an
        /// event.
        /// </summary>
        private class GoogleCalendarBody : GoogleCalendar { public string Body(Event e) { return GetCalendarData(e); } }

        [Fact]
        public void GoogleCalendar_AllDayEventIsSentWithDatesAndExclusiveEnd()
        {
            // An all-day event whose start and end fall on the same day.
            var ev = new Event { Summary = "Birthday", IsAllDayEvent = true, StartTime = new DateTime(2024, 5, 3), EndTime = new DateTime(2024, 5, 3) };

            string body = new GoogleCalendarBody().Body(ev);

            Assert.Contains("\"start\": { \"date\": \"2024-05-03\" }", body);
            // The end is sent as a date one day after the start, which makes it exclusive.
            Assert.Contains("\"end\": { \"date\": \"2024-05-04\" }", body);
        }
    }
}
