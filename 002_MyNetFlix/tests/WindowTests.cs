/*
 * Drives the MyNetFlix plug-in's window through the MediaPortal host runner and checks what its
 * facade list, GUI properties and thumbs folder show. xUnit builds a new instance for each test,
 * so each test gets its own Server on a free port and its own temporary home folder. The server is
 * set as the process-wide default web proxy, so the plug-in's requests reach it. The constructor
 * starts the window and answers "yes" to the sign-in prompt. Tests then feed input lines and
 * commands through Run and read the list back one column at a time.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using MediaPortal;
using MediaPortal.Configuration;
using MediaPortal.GUI.Library;
using Mono.Data.Sqlite;
using MyNetFlix.Common;
using NetflixService;
using Xunit;

namespace MyNetFlix
{
    /// <summary>
    /// The plug-in's jobs through its window as the host runner drives it, against the stand-in
    /// server started in-process; each test has a new server and new host folders.
    /// </summary>
    public class WindowTests : IDisposable
    {
        /// <summary>
        /// The server refuses any API call whose oauth_consumer_key or HMAC-SHA1 signature doesn't
        /// match this pair, so it must be the pair the plug-in signs with.
        /// </summary>
        readonly Server server = new Server(Settings.ConsumerKey, Settings.ConsumerSecret);
        /// <summary>
        /// The N format gives 32 hex digits without dashes, so every test instance gets its own
        /// folder under the temp path.
        /// </summary>
        readonly string home = Path.Combine(Path.GetTempPath(), "mynetflix-" + Guid.NewGuid().ToString("N"));
        readonly string thumbs;
        GUIWindow window;

        public WindowTests()
        {
            Config.Home = home;
            thumbs = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\";
            // DefaultWebProxy is process-wide, so every WebRequest without its own proxy goes to
            // this server, which answers by the host that was asked for.
            WebRequest.DefaultWebProxy = new WebProxy("http://127.0.0.1:" + server.Port);
            // Dialogs read one line of Host.Input each, so "yes" confirms the sign-in prompt shown
            // while the window page-loads.
            window = Start("yes");
        }

        public void Dispose()
        {
            server.Dispose();
            // Files can still be in use here, for instance a cover being written. An IOException
            // is ignored so cleanup cannot fail the test.
            try { Directory.Delete(home, true); }
            catch (IOException) { }
        }

        static GUIWindow Start(string input)
        {
            Host.Input = new StringReader(input);
            return Host.Start(typeof(MyNetFlixMain).Assembly.Location);
        }

        GUIFacadeControl Facade
        {
            get { return (GUIFacadeControl)window.GetControl(50); }
        }

        string Column(Func<GUIListItem, object> value)
        {
            // Joins one value per facade item with |, in list order. Items labelled A and B give
            // "A|B", and an empty list gives an empty string.
            return string.Join("|", Enumerable.Range(0, Facade.Count).Select(i => value(Facade[i])));
        }

        void Run(string input, params string[] commands)
        {
            // Input is set before the commands run, so a keyboard or yes/no dialog opened by any
            // of them reads its line from here. An exhausted reader gives null, which both dialogs
            // take as not confirmed.
            Host.Input = new StringReader(input);
            foreach (string command in commands)
                Host.Command(window, command);
        }

        static void WaitFor(string file)
        {
            // Polls at most 100 times at 100 ms, about ten seconds, because files can land after
            // the call that asks for them. The assertion message names the missing file.
            for (int i = 0; i < 100 && !File.Exists(file); i++)
                Thread.Sleep(100);
            Assert.True(File.Exists(file), file);
        }

        [Fact]
        public void StartSignsInOnceAndListsTheDiscQueue()
        {
            Assert.IsType<GUIButtonControl>(window.GetControl(2));
            Assert.Equal("The Long Road|Harbour Lights: Season 1: Disc 1|Iron Harbor|Last Light", Column(i => i.Label));
            Assert.True(File.Exists(Path.Combine(Config.GetFolder(Config.Dir.Config), "MyNetFlix.token")));
            // A second start with no input would decline any new sign-in prompt, so still finding
            // 4 items shows that the saved token file is reused.
            window = Start("");
            Assert.Equal(4, Facade.Count);
        }

        [Fact]
        public void ADeclinedSignInListsNothing()
        {
            // A subfolder of the home has no token file yet, so the prompt appears and "no"
            // declines it.
            Config.Home = Path.Combine(home, "declined");
            window = Start("no");
            Assert.Equal(0, Facade.Count);
            Assert.False(File.Exists(Path.Combine(Config.GetFolder(Config.Dir.Config), "MyNetFlix.token")));
        }

        [Theory]
        [InlineData(2, "The Long Road|Harbour Lights: Season 1: Disc 1|Iron Harbor|Last Light", "dvd_instant.png|dvd.png|bluray.png|dvd.png")]
        [InlineData(3, "Harbour Lights|A Quiet Field|Cold Front", "dvd_instant.png|dvd_instant.png|instant.png")]
        [InlineData(5, "Paper Moons|Night Train to Oslo", "dvd_bluray.png|all.png")]
        [InlineData(6, "Night Train to Oslo|Paper Moons|Harbour Lights: Season 1: The Storm|Harbour Lights: Season 1: Pilot|The Baker's Daughter|A Quiet Field|Iron Harbor", "all.png|dvd_bluray.png|instant.png|instant.png|dvd.png|dvd_instant.png|dvd_bluray.png")]
        [InlineData(7, "Summer of Kites|The Long Road|Night Train to Oslo|Paper Moons", "dvd_bluray.png|all.png|all.png|dvd_bluray.png")]
        [InlineData(12, "0 - Night Train to Oslo|0 - Paper Moons|0 - Harbour Lights: Season 1: The Storm|0 - Harbour Lights: Season 1: Pilot|4 - The Baker's Daughter|5 - A Quiet Field|2 - Iron Harbor", "all.png|dvd_bluray.png|instant.png|instant.png|dvd.png|dvd_instant.png|dvd_bluray.png")]
        [InlineData(18, "A Quiet Field|Harbour Lights|Summer of Kites|Night Train to Oslo|The Long Road|The Bakers Daughter|Iron Harbor|Cold Front|Paper Moons|Last Light", "dvd_instant.png|dvd_instant.png|dvd_bluray.png|all.png|all.png|dvd.png|dvd_bluray.png|instant.png|dvd_bluray.png|dvd_bluray.png")]
        [InlineData(8, "Summer of Kites", "dvd_bluray.png")]
        [InlineData(10, "Last Light", "dvd_bluray.png")]
        public void EachButtonListsItsTitles(int button, string labels, string icons)
        {
            // Each row gives the expected labels and icons in facade order. Every item's thumbnail
            // must also lie under the Covers folder.
            Run("", "click 5", "click " + button);
            Assert.Equal(labels, Column(i => i.Label));
            Assert.Equal(icons, Column(i => i.IconImage));
            Assert.All(Enumerable.Range(0, Facade.Count), i => Assert.StartsWith(thumbs + "Covers", Facade[i].ThumbnailImage));
        }

        [Fact]
        public void SearchFindsTitlesAndPeopleThatOpen()
        {
            // "harbour" answers the keyboard that control 4 opens. "open 0" selects the first
            // result and clicks the facade.
            Run("harbour", "click 4", "open 0");
            Assert.Equal("Harbour Lights: Season 1: Pilot|Harbour Lights: Season 1: The Storm|Harbour Lights: Season 1: Low Tide", Column(i => i.Label));
            Assert.Equal("instant.png|instant.png|instant.png", Column(i => i.IconImage));
            Run("mara", "click 4");
            Assert.Equal("Mara Quinn", Column(i => i.Label));
            Run("", "open 0");
            Assert.Equal("The Long Road|A Quiet Field|Harbour Lights", Column(i => i.Label));
            Assert.Equal("all.png|dvd_instant.png|dvd_instant.png", Column(i => i.IconImage));
        }

        [Fact]
        public void AnInstantSeriesOpensItsEpisodesWithTheWatchedOnesMarked()
        {
            // The watched row is inserted before the window lists episodes. The expected flags
            // show that this reference marks only the second episode.
            using (var connection = new SqliteConnection("Data Source=" + Path.Combine(Config.GetFolder(Config.Dir.Database), "MyNetFlix.db3")))
            {
                connection.Open();
                new SqliteCommand("INSERT INTO watched VALUES ('http://api.netflix.com/catalog/titles/programs/70000012')", connection).ExecuteNonQuery();
            }
            Run("", "click 3", "open 0");
            Assert.Equal("Pilot|The Storm|Low Tide", Column(i => i.Label));
            Assert.Equal("False|True|False", Column(i => i.IsPlayed));
            Assert.Equal("Pilot|45 Min|TV-PG", GUIPropertyManager.GetProperty("#movietitle") + "|" + GUIPropertyManager.GetProperty("#movieruntime") + "|" + GUIPropertyManager.GetProperty("#movierated"));
        }

        [Fact]
        public void SelectionShowsTheDetails()
        {
            Run("", "select 2");
            // An unset or empty property reads as "", which is why the instant slot between two
            // separators is empty.
            Assert.Equal("Iron Harbor|2010|109 Min|R|2|4|True|True||available now", string.Join("|", new[] { "#movietitle", "#movieyear", "#movieruntime", "#movierated", "#movierating", "#starrating", "#dvdvideo", "#blurayvideo", "#instantvideo", "#availability" }.Select(GUIPropertyManager.GetProperty)));
            Assert.StartsWith(thumbs + @"Covers\60000002", GUIPropertyManager.GetProperty("#detailcover"));
        }

        [Fact]
        public void CoversArriveOnceInTheThumbsFolder()
        {
            string cover = thumbs + @"Covers\60000001L.jpg", backdrop = thumbs + @"BackDrops\60000001BD.jpg";
            WaitFor(cover);
            WaitFor(backdrop);
            // Every title's cover arrives, not only the first few.
            WaitFor(thumbs + @"Covers\60000009L.jpg");
            // The cover's write time is taken before the cover is shown again. After the list and
            // details use it and 500 ms pass, an unchanged time shows it was not fetched a second
            // time.
            DateTime fetched = File.GetLastWriteTimeUtc(cover);
            Run("", "click 2", "select 0");
            Assert.Equal(cover, Facade[0].ThumbnailImage);
            Assert.Equal(cover + "|" + backdrop, GUIPropertyManager.GetProperty("#detailcover") + "|" + GUIPropertyManager.GetProperty("#detailBackground"));
            Thread.Sleep(500);
            Assert.Equal(fetched, File.GetLastWriteTimeUtc(cover));
        }
    }
}
