using System;
using System.ComponentModel.DataAnnotations;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// The tools: the list editor's orphans and duplicates lists, and the support report. The
    /// lists are read through SQLiteDataService, the IDataService that ViewModelLocator registers,
    /// on a file made by CreateNewDatabase: ListEditorToolViewModel itself cannot be made here (its
    /// constructor sizes a column from WPF's Application.Current). In the DataAccess collection, as
    /// MasterDatabaseTests (LogUtil.SetupLog races).
    /// </summary>
    [Collection("DataAccess")]
    public class ToolsJobTests : NewFileTests
    {
        // Each test makes its file (NewFileWithCountries).
        public ToolsJobTests() : base("fenvalix-tools-") { }

        /// <summary>
        /// A new file with the given places in its Country place field.
        /// </summary>
        private long[] NewFileWithCountries(params string[] names)
        {
            Assert.True(service.CreateNewDatabase(Path.Combine(dir, "family.clz"), false));
            SQLiteDataAccess data = service.GetDataAccess();
            return names.Select(n => data.InsertRecord(new PLACEPART { PLACENAME = n, INFOTYPECODE = Constants.PLACE_INFOTYPE_COUNTRY })).ToArray();
        }

        [Fact]
        public void OrphansListHoldsThePlaceThatNoRecordUses()
        {
            long[] ids = NewFileWithCountries("France", "Spain", "Italy");
            service.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = 3, ADM0PLACEPARTID = ids[0] });
            service.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = 3, ADM0PLACEPARTID = ids[1] });

            var orphans = service.SearchForOrphansList().Where(e => e.InfoTypeCode == Constants.PLACE_INFOTYPE_COUNTRY).ToList();

            Assert.Equal(new[] { "Italy" }, orphans.Select(e => e.Text));
            Assert.Equal(ids[2], orphans[0].LookupID);
        }

        [Fact]
        public void DuplicatesListHoldsBothEntriesWithTheSameText()
        {
            long[] ids = NewFileWithCountries("Paris", "Lyon", "Paris");

            var duplicates = service.SearchForDuplicatesList().Where(e => e.InfoTypeCode == Constants.PLACE_INFOTYPE_COUNTRY).ToList();

            Assert.Equal(new[] { "Paris", "Paris" }, duplicates.Select(e => e.Text));
            Assert.Equal(new[] { ids[0], ids[2] }, duplicates.Select(e => e.LookupID).OrderBy(i => i));
        }

        /// <summary>
        /// SupportReport is a WPF window, which cannot run under Mono: the test drives the calls
        /// beneath BtnSend_Click in its order (a blank From falls back to the support address and
        /// passes the e-mail check, no log is attached, SendMail.TransmitSupportMessage with the key
        /// the handler passes, "OK" is success). The vendor endpoint stays as the code names it;
        /// SupportEndpoint routes it to a listener on 127.0.0.1.
        /// </summary>
        [Fact]
        public void SupportReportArrivesAtTheSupportEndpointWithItsText()
        {
            string from = "";
            if (string.IsNullOrEmpty(from))
                from = "support@helpdesk.example";
            // IsValidEmail: the window class itself does not load under Mono.
            Assert.True(new EmailAddressAttribute().IsValid(from));
            // The handler passes SendMail.ClzMailKey, which is internal to Fenvalix.Common.
            string key = (string)typeof(SendMail).GetField("ClzMailKey", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);

            using (var endpoint = new SupportEndpoint(dir))
            using (var ml = new SendMail())
            {
                string resmsg = ml.TransmitSupportMessage(from, "", key, "Message for Fenvalix Support", "The list editor shows no orphans.", "").ToString();

                Assert.Equal("OK", resmsg);
                Assert.True(endpoint.Request.Wait(TimeSpan.FromSeconds(30)));
                string request = endpoint.Request.Result;
                Assert.StartsWith("CONNECT helpdesk.example:443 ", request);
                Assert.Contains("POST /wp-content/plugins/mail-endpoint/error_report_sender.php ", request);
                Assert.Matches("name=\"?message\"?\r\n(.*\r\n)*\r\nThe list editor shows no orphans.\r\n", request);
                Assert.Matches("name=\"?subject\"?\r\n(.*\r\n)*\r\nMessage for Fenvalix Support\r\n", request);
                Assert.Matches("name=\"?emailfrom\"?\r\n(.*\r\n)*\r\nsupport@helpdesk.example\r\n", request);
            }
        }

        /// <summary>
        /// Stands where the support endpoint https://helpdesk.example/ would be. The HTTP client is
        /// pointed at it by the https_proxy variable (under Mono, HttpClient takes neither
        /// WebRequest.RegisterPrefix nor ServicePointManager's certificate callback): it accepts the
        /// tunnel to helpdesk.example:443 and answers it itself, over TLS with a throwaway
        /// certificate made by openssl, which Mono's TLS trusts for the time of the test
        /// (MonoTlsSettings.DefaultSettings.TrustAnchors). Request is what the client sent.
        /// </summary>
        private sealed class SupportEndpoint : IDisposable
        {
            readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            readonly string proxy = Environment.GetEnvironmentVariable("https_proxy");
            readonly PropertyInfo anchors;
            readonly object settings;
            readonly object trusted;
            public readonly Task<string> Request;

            public SupportEndpoint(string dir)
            {
                X509Certificate2 cert = MakeCertificate(dir);
                Type tls = Type.GetType("Mono.Security.Interface.MonoTlsSettings, Mono.Security", true);
                settings = tls.GetProperty("DefaultSettings").GetValue(null);
                anchors = tls.GetProperty("TrustAnchors");
                trusted = anchors.GetValue(settings);
                anchors.SetValue(settings, new X509CertificateCollection { new X509Certificate(cert.RawData) });
                listener.Start();
                Environment.SetEnvironmentVariable("https_proxy", "http://127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port);
                Request = Task.Run(() => Serve(cert));
            }

            private string Serve(X509Certificate2 cert)
            {
                using (TcpClient client = listener.AcceptTcpClient())
                {
                    NetworkStream tunnel = client.GetStream();
                    string connect = ReadHead(tunnel);
                    Write(tunnel, "HTTP/1.1 200 Connection established\r\n\r\n");
                    using (var stream = new SslStream(tunnel))
                    {
                        stream.AuthenticateAsServer(cert);
                        string head = ReadHead(stream);
                        var body = new byte[int.Parse(Regex.Match(head, @"Content-Length:\s*(\d+)", RegexOptions.IgnoreCase).Groups[1].Value)];
                        for (int read = 0, n = 1; read < body.Length && n > 0; read += n)
                            n = stream.Read(body, read, body.Length - read);
                        Write(stream, "HTTP/1.1 200 OK\r\nContent-Length: 0\r\nConnection: close\r\n\r\n");
                        return connect + head + Encoding.UTF8.GetString(body);
                    }
                }
            }

            private static string ReadHead(Stream stream)
            {
                var head = new StringBuilder();
                for (int b; !head.ToString().EndsWith("\r\n\r\n") && (b = stream.ReadByte()) >= 0; )
                    head.Append((char)b);
                return head.ToString();
            }

            private static void Write(Stream stream, string text)
            {
                byte[] bytes = Encoding.ASCII.GetBytes(text);
                stream.Write(bytes, 0, bytes.Length);
                stream.Flush();
            }

            private static X509Certificate2 MakeCertificate(string dir)
            {
                Openssl(dir, "req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -subj /CN=helpdesk.example -days 1");
                // PBE-SHA1-3DES: the PKCS#12 encryption that Mono reads.
                Openssl(dir, "pkcs12 -export -inkey key.pem -in cert.pem -out cert.pfx -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1");
                return new X509Certificate2(File.ReadAllBytes(Path.Combine(dir, "cert.pfx")), "");
            }

            private static void Openssl(string dir, string arguments)
            {
                var start = new ProcessStartInfo("openssl", arguments) { WorkingDirectory = dir, UseShellExecute = false, RedirectStandardError = true };
                using (Process openssl = Process.Start(start))
                {
                    string error = openssl.StandardError.ReadToEnd();
                    openssl.WaitForExit();
                    Assert.True(openssl.ExitCode == 0, error);
                }
            }

            public void Dispose()
            {
                Environment.SetEnvironmentVariable("https_proxy", proxy);
                anchors.SetValue(settings, trusted);
                listener.Stop();
            }
        }

        /// <summary>
        /// The data cleanup tool's family names update (DataCleanupToolViewModel's command calls
        /// UpdateFamilyNames) on a family whose title the user locked: it asks before replacing the
        /// title, and an answer of No keeps it.
        /// </summary>
        [Fact]
        public void FamilyNamesUpdateKeepsALockedTitleWhenTheUserAnswersNo()
        {
            Assert.True(service.CreateNewDatabase(Path.Combine(dir, "family.clz"), false));
            long family = service.GetDataAccess().InsertRecord(new FAMILYGROUP { TITLE = "The Smiths of Leeds", TITLELOCKED = 1 });
            dialogProxy.Yes = false;

            service.UpdateFamilyNames();

            Assert.Contains(dialogProxy.Calls, c => c.StartsWith("ShowYesNoMessage"));
            Assert.Equal("The Smiths of Leeds", service.GetDataAccess().GetRecord<FAMILYGROUP>(family).TITLE);
        }

        /// <summary>
        /// Two country places "Paris" merged in the list editor with a list value of the same text
        /// selected first: the places stay among themselves, so the second place's subject moves
        /// to the first place, which is kept.
        /// </summary>
        [Fact]
        public void MergedPlacesKeepAPlaceAsTargetWhenAListValueOfTheSameTextIsSelectedFirst()
        {
            long[] ids = NewFileWithCountries("Paris", "Paris");
            SQLiteDataAccess data = service.GetDataAccess();
            // The third list value: its id is no place's id.
            long value = new[] { "Lyon", "Nice", "Paris" }.Select(v => data.InsertRecord(new LISTVALUELOOKUP { VALUE = v })).ToArray()[2];
            long subject = data.InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = 3, ADM0PLACEPARTID = ids[1] });
            var items = new System.Collections.ObjectModel.ObservableCollection<Fenvalix.DataService.Wrappers.ListItemContentModelVM>(
                new[] { (EContentListTable.LISTVALUELOOKUP, value, 0L), (EContentListTable.PLACEPART, ids[0], Constants.PLACE_INFOTYPE_COUNTRY), (EContentListTable.PLACEPART, ids[1], Constants.PLACE_INFOTYPE_COUNTRY) }
                .Select(i => new Fenvalix.DataService.Wrappers.ListItemContentModelVM(new Fenvalix.Models.ListItemContentModel { TableType = i.Item1, LookupID = i.Item2, InfoTypeCode = i.Item3, Text = "Paris", IsLookupTableType = true })));

            service.MergeTextItems(items, items[1]);

            Assert.Equal("Paris", data.GetRecord<PLACEPART>(ids[0])?.PLACENAME);
            Assert.Null(data.GetRecord<PLACEPART>(ids[1]));
            Assert.Equal(ids[0], data.GetRecord<Fenvalix.DataAccess.SUBJECT>(subject).ADM0PLACEPARTID);
            Assert.Equal("Paris", data.GetRecord<LISTVALUELOOKUP>(value)?.VALUE);
        }

        /// <summary>
        /// A group type added in the list editor (InsertTextItems, which returns its code) and
        /// renamed there: the editor's save (EditTextItems with the list's modified items) writes
        /// the new name to that group type.
        /// </summary>
        [Fact]
        public void RenamedGroupTypeIsSavedUnderItsNewName()
        {
            Assert.True(service.CreateNewDatabase(Path.Combine(dir, "family.clz"), false));
            Fenvalix.Models.ListItemContentModel Item(long id) => new Fenvalix.Models.ListItemContentModel { LookupID = id, Text = "Cousin", IsLookupTableType = true, TableType = EContentListTable.GroupType };
            long code = service.InsertTextItems(new Fenvalix.DataService.Wrappers.ListItemContentModelVM(Item(-1))).Value;
            var list = new Fenvalix.DataService.Wrappers.ChangeTrackingCollection<Fenvalix.DataService.Wrappers.ListItemContentModelVM>(new[] { new Fenvalix.DataService.Wrappers.ListItemContentModelVM(Item(code)) });
            list[0].Text = "Cousins";

            service.EditTextItems(list.ModifiedItems);

            Assert.Equal("Cousins", service.GetDataAccess().GetFilteredRecords<GROUPTYPELOOKUP>(code, "GROUPTYPECODE").Single().GROUPTYPENAME);
        }

        /// <summary>
        /// The event location editor's list (BuildEventLocationList, which its constructor calls)
        /// over events with and without a place summary: the events with none make one entry. Its
        /// constructor sizes a column from WPF's Application.Current, so the editor is made without
        /// it and given the data service and the list dictionary the constructor keeps.
        /// </summary>
        [Fact]
        public void EventLocationListHoldsTheEventsWithoutAPlace()
        {
            Assert.True(service.CreateNewDatabase(Path.Combine(dir, "family.clz"), false));
            SQLiteDataAccess data = service.GetDataAccess();
            foreach (string place in new[] { "Leeds", null, "Leeds", null })
                data.InsertRecord(new EVENT { TITLE = "Birth", PLACESUMMARY = place });
            var editor = (Fenvalix.MainApp.EventLocationEditorViewModel)System.Runtime.Serialization.FormatterServices.GetUninitializedObject(typeof(Fenvalix.MainApp.EventLocationEditorViewModel));
            var flags = BindingFlags.NonPublic | BindingFlags.Instance;
            typeof(Fenvalix.MainApp.EventLocationEditorViewModel).GetField("_DataService", flags).SetValue(editor, service);
            typeof(Fenvalix.MainApp.EventLocationEditorViewModel).GetField("_placeSummaryToListItemDict", flags).SetValue(editor, new System.Collections.Generic.Dictionary<string, int>());

            editor.BuildEventLocationList();

            Assert.Equal(2, editor.EventLocationList.Single(l => l.LocationText == "Leeds").EventCount);
            Assert.Equal(2, editor.EventLocationList.Single(l => string.IsNullOrEmpty(l.LocationText)).EventCount);
        }
    }
}
