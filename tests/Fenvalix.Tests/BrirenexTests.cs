using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using BRIRENEX.Cloud.Authentication;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Cloud.Dav;
using BRIRENEX.Cloud.GoogleCalendar;
using BRIRENEX.vFormats;
using Xunit;

namespace Fenvalix.Tests
{
    public class BrirenexTests
    {
        private static string Save(vFormat format)
        {
            using (var stream = new MemoryStream())
            {
                format.SaveToStream(stream);
                return Encoding.UTF8.GetString(stream.ToArray());
            }
        }

        private static T Load<T>(string text) where T : vFormat, new()
        {
            var format = new T();
            format.LoadFromStream(new MemoryStream(Encoding.UTF8.GetBytes(text)));
            return format;
        }

        [Fact]
        public void VCard_ReadsContactAndWritesItBack()
        {
            var card = Load<vCard>("BEGIN:VCARD\r\nVERSION:3.0\r\nUID:42\r\nFN:Ann Lee\r\nN:Ann;Lee;;;\r\n" +
                                   "EMAIL;TYPE=INTERNET,pref:ann@example.org\r\nTEL;TYPE=work,voice:+1 555 0100\r\n" +
                                   "ADR;TYPE=home:;;1 Main St;Springfield;;12345;USA\r\nX-NOTE:kept\r\nEND:VCARD\r\n");

            vContact contact = card.Contacts.Single();
            Assert.Equal(vCardVersion.v30, card.vCardVersion);
            Assert.Equal("Ann Lee", contact.FullName);
            Assert.Equal("Lee", contact.LastName);
            Assert.Equal("ann@example.org", contact.Emails[0].EmailAddress);
            Assert.True(contact.Emails[0].Preferred);
            Assert.Equal(vPhoneTypes.Work | vPhoneTypes.Voice, contact.Phones[0].PhoneType);
            Assert.Equal("Springfield", contact.Addresses[0].City);
            Assert.Equal(vAddressType.Home, contact.Addresses[0].AddressType);

            vContact again = Load<vCard>(Save(card)).Contacts.Single();
            Assert.Equal("42", again.Id);
            Assert.Equal("Ann", again.FirstName);
            Assert.Equal("+1 555 0100", again.Phones[0].PhoneNumber);
            Assert.Equal("1 Main St", again.Addresses[0].Street);
            Assert.Equal("kept", again.vProperties.xProperties.Single().Value);
        }

        [Fact]
        public void VCard21_WritesBareTypeParameters()
        {
            var card = new vCard { vCardVersion = vCardVersion.v21 };
            vContact contact = card.Contacts.Add();
            contact.vCardVersion = vCardVersion.v21;
            contact.FullName = "Bob";
            vCardPhone phone = contact.Phones.Add();
            phone.PhoneNumber = "123";
            phone.PhoneType = vPhoneTypes.Home | vPhoneTypes.Pref;

            string text = Save(card);

            Assert.Contains("VERSION:2.1\r\n", text);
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
            Assert.Equal(new DateTime(2024, 1, 2, 9, 0, 0), ev.DtStart);
            Assert.Equal("Europe/Berlin", ev.vDtStart.TimeZone);
            Assert.Equal(DateTimeKind.Utc, ev.DtEnd.Value.Kind);
            Assert.Equal("Family meeting", ev.Summary);
            Assert.Equal(vCalendarRecurrenceFrequency.Daily, ev.RecurrenceRules[0].Frequency);
            Assert.Equal(2, ev.RecurrenceRules[0].Interval);
            Assert.Equal("-PT15M", ev.Alarms.Single().Trigger.Value);

            string text = Save(calendar);
            Assert.StartsWith("BEGIN:VCALENDAR\r\n", text);
            Assert.Contains("DTSTART;TZID=Europe/Berlin:20240102T090000\r\n", text);
            Assert.Contains("DTEND:20240102T100000Z\r\n", text);
            vEvent again = Load<VCalendar>(text).VEvents.Single();
            Assert.Equal("Soon", again.Alarms[0].Description.Text);
            Assert.Equal(new[] { 1 }, again.RecurrenceRules[0].ByMonth);
        }

        [Fact]
        public void LongLines_AreFoldedAndUnfolded()
        {
            var calendar = new VCalendar();
            vEvent ev = calendar.VEvents.Add();
            ev.Id = "x";
            ev.Summary = new string('a', 200);

            string text = Save(calendar);

            Assert.All(text.Split(new[] { "\r\n" }, StringSplitOptions.None), line => Assert.True(line.Length <= 75));
            Assert.Contains("\r\n a", text);
            Assert.Equal(new string('a', 200), Load<VCalendar>(text).VEvents[0].Summary);
        }

        [Fact]
        public void Text_IsEscapedAndUnescaped()
        {
            var calendar = new VCalendar();
            vEvent ev = calendar.VEvents.Add();
            ev.Id = "x";
            ev.Summary = "Smith, John; notes\\here";

            string text = Save(calendar);

            Assert.Contains("SUMMARY:Smith\\, John\\; notes\\\\here\r\n", text);
            Assert.Equal("Smith, John; notes\\here", Load<VCalendar>(text).VEvents[0].Summary);
            Assert.Equal(new[] { "line1", "line2" },
                Load<VCalendar>("BEGIN:VCALENDAR\r\nBEGIN:VEVENT\r\nDESCRIPTION:line1\\nline2\r\nEND:VEVENT\r\nEND:VCALENDAR\r\n").VEvents[0].Description);
        }

        [Fact]
        public void Dates_KeepDateOnlyValuesAndRecurrenceDaySigns()
        {
            var calendar = Load<VCalendar>("BEGIN:VCALENDAR\r\nBEGIN:VEVENT\r\nUID:d\r\nDTSTART;VALUE=DATE:20240229\r\n" +
                                           "RRULE:FREQ=MONTHLY;BYDAY=-1SU\r\nEND:VEVENT\r\nEND:VCALENDAR\r\n");
            vEvent ev = calendar.VEvents[0];
            Assert.Equal(new DateTime(2024, 2, 29), ev.DtStart);
            Assert.Equal(-1, ev.RecurrenceRules[0].ByDay[0].Day);

            ev.RecurrenceRules[0].ByDay.Add(new VDay { Day = 2, DayOfWeek = DayOfWeek.Monday });
            string text = Save(calendar);

            Assert.Contains("DTSTART;VALUE=DATE:20240229\r\n", text);
            Assert.Contains("BYDAY=-1SU,2MO", text);
        }

        /// <summary>
        /// A plain client of the cloud base: the service classes derive from CloudBase the same way.
        /// </summary>
        private class LoopbackCloud : CloudBase
        {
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
            int port = new Random().Next(20000, 40000);
            string prefix = "http://127.0.0.1:" + port + "/dav/";
            using (var listener = new HttpListener())
            {
                listener.Prefixes.Add(prefix);
                listener.Start();
                Task<HttpListenerContext> pending = listener.GetContextAsync();
                var cloud = new LoopbackCloud(prefix);
                Task<string> call = Task.Run(() => cloud.Post("contacts/list", "<propfind/>",
                    new HttpRequestInfo { ContentType = "text/xml" }));

                HttpListenerContext context = await pending;
                string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                byte[] reply = Encoding.UTF8.GetBytes("<multistatus/>");
                context.Response.OutputStream.Write(reply, 0, reply.Length);
                context.Response.Close();

                Assert.Equal("<multistatus/>", await call);
                Assert.Equal("POST", context.Request.HttpMethod);
                Assert.Equal("/dav/contacts/list", context.Request.Url.AbsolutePath);
                Assert.Equal("Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes("ann:secret")), context.Request.Headers["Authorization"]);
                Assert.StartsWith("text/xml", context.Request.ContentType);
                Assert.Equal("<propfind/>", body);
            }
        }

        [Fact]
        public void RequestParameters_BuildQueryAndMultipartBody()
        {
            var parameters = new RequestParameters { ["id"] = "7", ["name"] = "a b&c" };
            Assert.Equal("id=7&name=a%20b%26c", parameters.Text);

            var upload = new RequestParameters();
            upload.AddStream("file", "photo.jpg", new MemoryStream(Encoding.UTF8.GetBytes("DATA")), "image/jpeg");
            string body = new StreamReader(upload.Stream).ReadToEnd();
            string boundary = upload.ContentType.Substring("multipart/form-data; boundary=".Length);

            Assert.Contains("--" + boundary + "\r\nContent-Disposition: form-data; name=\"file\"; filename=\"photo.jpg\"\r\nContent-Type: image/jpeg\r\n\r\nDATA\r\n", body);
            Assert.EndsWith("--" + boundary + "--\r\n", body);
        }

        [Fact]
        public void GoogleCalendar_OAuthBuildsSignInUrlAndSignsRequests()
        {
            var calendar = new GoogleCalendar();
            OAuth oauth = calendar.Authenticator;
            oauth.OAuthApplication.Key = "app-key";

            Exception error = Assert.Throws<OAuthException>(() => calendar.Open());
            Assert.Contains(oauth.AuthorizationRequestUrl, error.Message);
            Assert.StartsWith("https://accounts.google.com/o/oauth2/auth?client_id=app-key&redirect_uri=http%3A%2F%2F127.0.0.1%2F&response_type=code", oauth.AuthorizationRequestUrl);
            Assert.Contains("&scope=https%3A%2F%2Fwww.googleapis.com%2Fauth%2Fuserinfo.email+", oauth.AuthorizationRequestUrl);

            oauth.SetTokens("access_token=tok%201&refresh_token=r");
            string url = "https://www.googleapis.com/calendar/v3/users/me/calendarList";
            Stream body = null;
            var info = new HttpRequestInfo();
            ((IAuthenticator)oauth).RequestAuthentication("GET", ref url, ref body, null, info);

            Assert.Equal("https://www.googleapis.com/calendar/v3/users/me/calendarList?access_token=tok+1&key=app-key", url);
            Assert.Equal("tok 1", oauth.GetValues("access_token"));
        }

        private static string MultiStatus(string responses)
        {
            return "<?xml version=\"1.0\"?><D:multistatus xmlns:D=\"DAV:\" xmlns:C=\"urn:ietf:params:xml:ns:carddav\">" + responses + "</D:multistatus>";
        }

        [Fact]
        public void CardDav_OpensAccountAndListsAddressBookCards()
        {
            ServicePointManager.Expect100Continue = false;
            string root = "http://127.0.0.1:" + new Random().Next(20000, 40000);
            var requests = new List<string>();
            using (var listener = new HttpListener())
            {
                listener.Prefixes.Add(root + "/dav/");
                listener.Start();
                Task server = Task.Run(() =>
                {
                    for (int n = 0; n < 5; n++)
                    {
                        HttpListenerContext context = listener.GetContext();
                        string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                        string path = context.Request.Url.AbsolutePath;
                        requests.Add(context.Request.HttpMethod + " " + path + " " + context.Request.Headers["Depth"] + " " + context.Request.Headers["Authorization"]);
                        string reply =
                            body.Contains("current-user-principal") ? MultiStatus("<D:response><D:href>/dav/</D:href><D:propstat><D:prop><D:current-user-principal><D:href>/dav/principals/ann/</D:href></D:current-user-principal></D:prop></D:propstat></D:response>")
                            : body.Contains("addressbook-home-set") ? MultiStatus("<D:response><D:href>/dav/principals/ann/</D:href><D:propstat><D:prop><D:displayname>Ann</D:displayname><C:addressbook-home-set><D:href>/dav/ann/</D:href></C:addressbook-home-set></D:prop></D:propstat></D:response>")
                            : body.Contains("resourcetype") ? MultiStatus("<D:response><D:href>/dav/ann/</D:href><D:propstat><D:prop><D:resourcetype><D:collection/></D:resourcetype></D:prop></D:propstat></D:response>" +
                                                                          "<D:response><D:href>/dav/ann/family/</D:href><D:propstat><D:prop><D:displayname>Family</D:displayname><D:resourcetype><D:collection/><C:addressbook/></D:resourcetype></D:prop></D:propstat></D:response>")
                            : body.Contains("getcontenttype") ? MultiStatus("<D:response><D:href>/dav/ann/family/42.vcf</D:href><D:propstat><D:prop><D:getetag>\"e1\"</D:getetag></D:prop></D:propstat></D:response>")
                            : MultiStatus("<D:response><D:href>/dav/ann/family/42.vcf</D:href><D:propstat><D:prop><C:address-data>BEGIN:VCARD\r\nVERSION:3.0\r\nUID:42\r\nFN:Ann Lee\r\nEND:VCARD\r\n</C:address-data></D:prop></D:propstat></D:response>");
                        byte[] bytes = Encoding.UTF8.GetBytes(reply);
                        context.Response.StatusCode = 207;
                        context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                        context.Response.Close();
                    }
                });

                var cardDav = new CardDav { UrlAddress = root + "/dav/" };
                ((ICloudBase)cardDav).Username = "ann";
                ((ICloudBase)cardDav).Password = "secret";
                cardDav.Open();
                server.Wait(10000);

                Assert.True(cardDav.Active);
                Assert.Equal("Ann", cardDav.DisplayText);
                Assert.Equal("Family", cardDav.Cards.Single().DisplayText);
                CardDavItem item = cardDav.Items.Single();
                Assert.Equal("/dav/ann/family/42.vcf", item.Referer);
                Assert.Equal("Ann Lee", item.vCard.Contacts[0].FullName);
                string auth = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes("ann:secret"));
                Assert.Equal(new[]
                {
                    "PROPFIND /dav/ 0 " + auth, "PROPFIND /dav/principals/ann/ 0 " + auth, "PROPFIND /dav/ann/ 1 " + auth,
                    "PROPFIND /dav/ann/family/ 1 " + auth, "REPORT /dav/ann/family/ 1 " + auth
                }, requests);
            }
        }
    }
}
