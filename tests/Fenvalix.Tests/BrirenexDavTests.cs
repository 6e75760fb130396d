/*
 * Runs a radicale CalDAV/CardDAV server as a child process and tests the library's CardDav and
 * CalDav clients against it. xUnit's class fixture starts one server and shares it with every test
 * in the class. Each test first creates its own collection directly in the server's storage folder
 * with Collection. It then opens a client as a user, posts or deletes items, and checks both the
 * client's lists and the files the server stored, using Files. Each test uses its own user name,
 * so tests don't see each other's collections on the shared server.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Cloud.Dav;
using BRIRENEX.vFormats;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// Debian's radicale (a CalDAV/CardDAV server) on a free 127.0.0.1 port, with its config and
    /// storage in a temporary folder: no authentication, every user may read and write.
    /// </summary>
    public sealed class RadicaleServer : IDisposable
    {
        /// <summary>
        /// The redirected output and error streams are drained asynchronously from the constructor,
        /// so the child never blocks on a full pipe.
        /// </summary>
        private readonly Process _process;
        /// <summary>
        /// Unique temporary folder that holds the rights file, the config and the stored
        /// collections; Dispose deletes it recursively.
        /// </summary>
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "radicale-" + Guid.NewGuid().ToString("N"));

        public string Url { get; }

        public RadicaleServer()
        {
            // Binding port 0 lets the system pick a free loopback port; the probe is stopped right
            // away so radicale can bind that port itself.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Url = "http://127.0.0.1:" + port + "/";
            // This is a process-wide setting, so the clients send request bodies at once instead
            // of waiting for an interim 100 reply.
            ServicePointManager.Expect100Continue = false;

            Directory.CreateDirectory(_folder);
            // A single section matches every user and every collection and grants RrWw; with
            // authentication off, any user name is accepted.
            File.WriteAllText(Path.Combine(_folder, "rights"), "[all]\nuser: .*\ncollection: .*\npermissions: RrWw\n");
            // Binds the server to the probed port, turns authentication off, reads rights from the
            // file above and stores collections under the collections subfolder.
            File.WriteAllText(Path.Combine(_folder, "config"),
                "[server]\nhosts = 127.0.0.1:" + port + "\n[auth]\ntype = none\n" +
                "[rights]\ntype = from_file\nfile = " + Path.Combine(_folder, "rights") + "\n" +
                "[storage]\nfilesystem_folder = " + Path.Combine(_folder, "collections") + "\n");
            // The executable is found by name on the search path; UseShellExecute must be false
            // for the streams to be redirected.
            _process = Process.Start(new ProcessStartInfo("radicale", "--config " + Path.Combine(_folder, "config"))
            {
                UseShellExecute = false,
                RedirectStandardError = true,
                RedirectStandardOutput = true
            });
            // No line handlers are attached, so the read lines are discarded; reading starts only
            // so that the pipes keep flowing.
            _process.BeginErrorReadLine();
            _process.BeginOutputReadLine();

            // Retries the connection every 100 ms until radicale accepts it. After 200 failed
            // tries (about 20 s), or as soon as the process has exited, the filter no longer
            // matches and the SocketException escapes, so a failed start fails the fixture instead
            // of hanging.
            for (int tries = 0; ; tries++)
            {
                try
                {
                    using (var client = new TcpClient())
                        client.Connect(IPAddress.Loopback, port);
                    break;
                }
                catch (SocketException) when (tries < 200 && !_process.HasExited)
                {
                    Thread.Sleep(100);
                }
            }
        }

        /// <summary>
        /// Makes an address book ("VADDRESSBOOK") or calendar ("VCALENDAR") collection of the user,
        /// as the server stores one.
        /// </summary>
        public void Collection(string user, string name, string tag)
        {
            // Uses the folder layout collections/collection-root/user/name, which matches the
            // server path /user/name/ that the tests expect in item Referers.
            string folder = Path.Combine(_folder, "collections", "collection-root", user, name);
            Directory.CreateDirectory(folder);
            // The tag in .Radicale.props marks the folder as an address book or a calendar; the
            // tag is inserted into the JSON unescaped.
            File.WriteAllText(Path.Combine(folder, ".Radicale.props"), "{\"tag\": \"" + tag + "\"}");
        }

        /// <summary>
        /// The names of the resources stored in a collection.
        /// </summary>
        public string[] Files(string user, string name)
        {
            // Returns plain file names only, with dot-files such as .Radicale.props removed, and
            // sorts them so tests can compare against an array.
            return Directory.GetFiles(Path.Combine(_folder, "collections", "collection-root", user, name))
                .Select(Path.GetFileName).Where(f => !f.StartsWith(".")).OrderBy(f => f).ToArray();
        }

        public void Dispose()
        {
            // Kills the process only if it is still running, and waits up to 10 s so the folder is
            // no longer in use when it is deleted.
            if (!_process.HasExited)
            {
                _process.Kill();
                _process.WaitForExit(10000);
            }
            _process.Dispose();
            Directory.Delete(_folder, true);
        }
    }

    /// <summary>
    /// CardDav and CalDav against a real server, as a user signs in to it.
    /// </summary>
    public class BrirenexDavTests : IClassFixture<RadicaleServer>
    {
        /// <summary>
        /// The same fixture instance is passed to every test of the class, so all tests share one
        /// server.
        /// </summary>
        private readonly RadicaleServer _server;

        public BrirenexDavTests(RadicaleServer server)
        {
            _server = server;
        }

        /// <summary>
        /// Sets the credentials through the explicit ICloudBase members, then opens the client; the
        /// password is ignored because the server has no authentication. Returns the same client so
        /// calls can be chained.
        /// </summary>
        private T Open<T>(T client, string user) where T : CloudBase
        {
            ((ICloudBase)client).Username = user;
            ((ICloudBase)client).Password = "secret";
            client.Open();
            return client;
        }

        private CardDav OpenCards(string user)
        {
            return Open(new CardDav { UrlAddress = _server.Url }, user);
        }

        /// <summary>
        /// Builds a card with one contact; the uid becomes the resource name, so c1 is stored as
        /// c1.vcf, as the tests assert.
        /// </summary>
        private static vCard Card(string uid, string given, string family)
        {
            var card = new vCard();
            vContact contact = card.Contacts.Add();
            contact.Id = uid;
            contact.FullName = given + " " + family;
            contact.FirstName = given;
            contact.LastName = family;
            return card;
        }

        [Fact]
        public void CardDav_AddedContactLandsInItsAddressBookAndReadsBack()
        {
            _server.Collection("ann", "family", "VADDRESSBOOK");
            CardDav cardDav = OpenCards("ann");
            // Opening discovers the user's collections; Single also checks that the address book
            // created above is the only one.
            CardDavCard book = cardDav.Cards.Single();

            CardDavItem item = book.Items.InsertItem();
            item.vCard = Card("c1", "Ann", "Lee");
            // Post uploads the inserted item; the Referer assert shows the name is the contact UID
            // plus .vcf under the book's path.
            book.Items.Post();

            Assert.Equal("/ann/family/c1.vcf", item.Referer);
            Assert.Equal(new[] { "c1.vcf" }, _server.Files("ann", "family"));
            // A second, freshly opened client reads the contact back from the server instead of
            // from the first client's lists.
            vContact again = OpenCards("ann").Cards.Single().Items.Single().vCard.Contacts.Single();
            Assert.Equal("Ann", again.FirstName);
            Assert.Equal("Lee", again.LastName);
        }

        [Fact]
        public void CalDav_AddedEventLandsInItsCalendarAndReadsBack()
        {
            _server.Collection("bob", "events", "VCALENDAR");
            CalDav calDav = Open(new CalDav { UrlAddress = _server.Url }, "bob");
            CalDavCalendar calendar = calDav.Calendars.Single();

            CalDavItem item = calendar.Items.InsertItem();
            vEvent ev = item.VCalendar.VEvents.Add();
            ev.Id = "e1";
            ev.Summary = "Family meeting";
            ev.DtStart = new DateTime(2024, 1, 2, 9, 0, 0, DateTimeKind.Utc);
            // The event is stored under its UID, so e1 becomes e1.ics in the calendar folder.
            calendar.Items.Post();

            Assert.Equal("/bob/events/e1.ics", item.Referer);
            Assert.Equal(new[] { "e1.ics" }, _server.Files("bob", "events"));
            // The client-wide Items list spans all calendars; with one calendar it holds just the
            // posted event.
            CalDavItem again = Open(new CalDav { UrlAddress = _server.Url }, "bob").Items.Single();
            Assert.Equal("Family meeting", again.VCalendar.VEvents.Single().Summary);
        }

        [Fact]
        public void CalDav_RefreshWhosePushIsRefusedSendsItOnce()
        {
            _server.Collection("eve", "events", "VCALENDAR");
            CalDav calDav = Open(new CalDav { UrlAddress = _server.Url }, "eve");
            CalDavItem item = calDav.Calendars.Single().Items.InsertItem();
            // Two events with different UIDs in one resource: the server refuses it.
            item.VCalendar.VEvents.Add().Id = "e1";
            // Two events with different UIDs in one resource are what the server refuses.
            item.VCalendar.VEvents.Add().Id = "e2";
            int refused = 0;
            // Counts every response passed to the Error event; the count of 1 checks that Refresh
            // sends the pending item once and then throws, with no repeat.
            calDav.Error += (object sender, CloudResponse response, Stream content, ref bool handled) => refused++;

            Assert.Throws<CloudWebException>(() => calDav.Refresh());
            Assert.Equal(1, refused);
        }

        [Fact]
        public void CalDav_EventDeletedOnTheServerIsGoneAfterRefresh()
        {
            _server.Collection("dee", "events", "VCALENDAR");
            CalDav calDav = Open(new CalDav { UrlAddress = _server.Url }, "dee");
            CalDavCalendar calendar = calDav.Calendars.Single();
            CalDavItem item = calendar.Items.InsertItem();
            vEvent ev = item.VCalendar.VEvents.Add();
            ev.Id = "ev-10";
            ev.DtStart = new DateTime(2024, 3, 4, 9, 0, 0, DateTimeKind.Utc);
            calendar.Items.Post();
            // Refresh reloads from the server, so the calendar then holds the single stored event.
            calDav.Refresh();
            Assert.Single(calendar.Items);

            calendar.Items.DeleteItem(calendar.Items.Single());
            // Post sends the deletion; the server folder is checked directly to confirm the
            // resource is gone before refreshing.
            calendar.Items.Post();
            Assert.Empty(_server.Files("dee", "events"));
            calDav.Refresh();

            // Both the calendar's list and the client-wide list must drop the item after Refresh.
            Assert.Empty(calendar.Items);
            Assert.Empty(calDav.Items);
        }

        [Fact]
        public void CardDav_CardDeletedElsewhereIsGoneAfterSync()
        {
            _server.Collection("cy", "family", "VADDRESSBOOK");
            CardDav cardDav = OpenCards("cy");
            CardDavCard book = cardDav.Cards.Single();
            book.Items.InsertItem().vCard = Card("c1", "Ann", "Lee");
            book.Items.InsertItem().vCard = Card("c2", "Bob", "Roe");
            book.Items.Post();
            cardDav.Refresh();
            Assert.Equal(2, cardDav.Items.Count);

            // A second client deletes c1 on the server, behind the first client's back.
            CardDav other = OpenCards("cy");
            other.Items.Single(i => i.Referer.EndsWith("c1.vcf")).Delete();
            // Sync keeps c1 but marks it DeletedInServer; only CleanUp then removes it from the
            // client-wide list and from the book's list.
            cardDav.Sync();

            Assert.Equal(ItemState.DeletedInServer, cardDav.Items.Single(i => i.Referer.EndsWith("c1.vcf")).ItemState);
            cardDav.CleanUp();
            Assert.Equal("Bob", cardDav.Items.Single().vCard.Contacts.Single().FirstName);
            Assert.Equal("Bob", book.Items.Single().vCard.Contacts.Single().FirstName);
        }
    }
}
