/*
 * Tests MovieProcessor, SeriesProcessor and MyNetFlixData against fixed XML, DataTable rows and a
 * fresh SQLite file. Each test gets its own host home folder, created in the constructor and
 * deleted in Dispose. The asserts check which icon, cover path and MovieInfo values the processors
 * derive from each kind of Netflix item. They also check the GUI properties that selecting an item
 * publishes. Parallel runs are turned off because Config.Home, the default web proxy and the GUI
 * properties are all process-wide.
 */
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Linq;
using MediaPortal.Configuration;
using MediaPortal.GUI.Library;
using Mono.Data.Sqlite;
using MyNetFlix.Database;
using MyNetFlix.NetFlix;
using WrapNetflix;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace MyNetFlix
{
    /// <summary>
    /// How the processors build list items and details from WrapNetflix items made from XML. Cover
    /// fetches fail at once on a closed loopback port; the host's folders are new for each test.
    /// </summary>
    public class ProcessorTests : IDisposable
    {
        /// <summary>
        /// availability dates are Unix seconds: 86400 is 1970-01-02 for DVD, and 172800 to 259200
        /// is the instant window from 1970-01-03 to 1970-01-04.
        /// </summary>
        const string Formats = "<link href='http://f' rel='http://schemas.netflix.com/catalog/titles/format_availability' title='formats'><delivery_formats>" +
            "<availability available_from='86400'><category scheme='http://api.netflix.com/categories/title_formats' label='DVD' term='DVD'/></availability>" +
            "<availability available_from='172800' available_until='259200'><category scheme='http://api.netflix.com/categories/title_formats' label='instant' term='instant'/></availability>" +
            "</delivery_formats></link>";
        /// <summary>
        /// A runtime of 7260 seconds becomes 121 minutes, and the box art's file name 60000001.jpg
        /// supplies the cover id.
        /// </summary>
        const string Body = "<title short='L' regular='The Long Road'/><box_art large='http://cdn-3.nflximg.com/us/boxshots/large/60000001.jpg'/>" +
            "<link href='http://api.netflix.com/catalog/titles/movies/60000001' rel='http://schemas.netflix.com/catalog/title' title='The Long Road'/>" + Formats +
            "<release_year>2004</release_year><category scheme='http://api.netflix.com/categories/mpaa_ratings' label='PG-13' term='PG-13'/><runtime>7260</runtime><average_rating>3.8</average_rating>";
        /// <summary>
        /// The Blu-ray format category is what gives the disc queue its bluray_instant icon;
        /// position 1 and the "available now" label end up in the MovieInfo.
        /// </summary>
        const string QueueXml = "<queue_item><id>http://api.netflix.com/users/u/queues/disc/available/1/60000001</id><position>1</position>" +
            "<category scheme='http://api.netflix.com/categories/queue_availability' label='available now' term='available now'>available now</category>" +
            "<category scheme='http://api.netflix.com/categories/title_formats' label='Blu-ray' term='Blu-ray'/>" + Body + "</queue_item>";

        readonly string covers;
        readonly MovieProcessor processor;

        public ProcessorTests()
        {
            // Points the host at a unique temp home, so the covers, backdrops and database of one
            // test never reach another.
            Config.Home = Path.Combine(Path.GetTempPath(), "mynetflix-" + Guid.NewGuid().ToString("N"));
            // Every web request goes to a closed loopback port, so cover downloads fail at once
            // instead of reaching the network.
            WebRequest.DefaultWebProxy = new WebProxy("http://127.0.0.1:1");
            // Cover files are expected as <cover id>.jpg in this folder, or <cover id>L.jpg when a
            // large cover already exists.
            covers = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\";
            processor = new MovieProcessor();
        }

        public void Dispose()
        {
            // Removes the whole temp home, including any SQLite file a test created.
            Directory.Delete(Config.Home, true);
        }

        static string Property(string tag)
        {
            // Reads a value that the processors published to the shared GUI property table.
            return GUIPropertyManager.GetProperty(tag);
        }

        [Fact]
        public void QueueItemsTakeIconsFormatsDatesAndCovers()
        {
            // true makes the icon come from the queue item's own format category, which gives
            // Blu-ray plus instant here.
            GUIListItem disc = processor.ProcessItem(new QueueItem(null, XElement.Parse(QueueXml)), 2, new ArrayList(), true);
            Assert.Equal("The Long Road", disc.Label);
            Assert.Equal("bluray_instant.png", disc.IconImage);
            Assert.Equal(covers + "60000001.jpg", disc.ThumbnailImage);
            var info = (MovieInfo)disc.TVTag;
            // Type is taken from the WrapNetflix class, and the runtime is shown in whole minutes:
            // 7260 / 60 = 121.
            Assert.Equal("60000001|60000001|QueueItem|PG-13|121|3.8|2004|1|available now", string.Join("|", info.MovieId, info.CoverId, info.Type, info.Rating, info.Runtime, info.MovieRating, info.Year, info.Position, info.Availability));
            Assert.False(info.IsSeries);
            Assert.Equal(new DateTime(1970, 1, 2), info.DVDAvailable);
            Assert.Equal(new DateTime(1970, 1, 3), info.AvailableFrom);
            Assert.Equal(new DateTime(1970, 1, 4), info.AvailableTo);

            // Elsewhere the formats decide; a large cover on disk is preferred.
            Directory.CreateDirectory(covers);
            File.WriteAllText(covers + "60000001L.jpg", "");
            // A user_rating element takes the place of the average rating 3.8 in MovieRating.
            GUIListItem instant = processor.ProcessItem(new QueueItem(null, XElement.Parse(QueueXml.Replace("</queue_item>", "<user_rating>4</user_rating></queue_item>"))), 3, new ArrayList(), false);
            Assert.Equal("dvd_instant.png", instant.IconImage);
            Assert.Equal(covers + "60000001L.jpg", instant.ThumbnailImage);
            Assert.Equal("4", ((MovieInfo)instant.TVTag).MovieRating);

            // Without box art the cover is named after the movie id.
            GUIListItem bare = processor.ProcessHistoryItem(new RentalHistoryItem(null, XElement.Parse("<rental_history_item><id>http://x/rental_history/all/60000002</id>" + Body.Replace("<box_art large='http://cdn-3.nflximg.com/us/boxshots/large/60000001.jpg'/>", "") + "</rental_history_item>")), 6, new ArrayList());
            Assert.Equal(covers + "60000002.jpg", bare.ThumbnailImage);
            Assert.Equal("dvd_instant.png", bare.IconImage);
        }

        [Fact]
        public void RatingItemsShowTheUsersStars()
        {
            string rated = "<ratings_item><id>http://x/ratings/title/60000001</id>" + Body + "<user_rating>4</user_rating></ratings_item>";
            // The label prefixes the user's stars; a not_interested rating carries no number and
            // shows as 0.
            Assert.Equal("4 - The Long Road", processor.ProcessRatingItem(new RatingItem(null, XElement.Parse(rated)), 12, false, new ArrayList()).Label);
            string notInterested = rated.Replace("<user_rating>4</user_rating>", "<user_rating value='not_interested'/>");
            Assert.Equal("0 - The Long Road", processor.ProcessRatingItem(new RatingItem(null, XElement.Parse(notInterested)), 12, false, new ArrayList()).Label);
        }

        [Fact]
        public void WebServiceRowsTakeTheirParentsCover()
        {
            var table = new DataTable();
            foreach (string column in new[] { "movieId", "parentId", "title", "isDVD", "isBluray", "isInstant", "instantAvailableFrom", "instantAvailableTo", "dvdAvailable", "blurayAvailable", "releaseYear" })
                table.Columns.Add(column);
            // A disc row with a parentId takes the parent's id as cover, movie and parent id and
            // is marked as a series. Its lowercase "true" still counts for instant.
            table.Rows.Add("http://api.netflix.com/catalog/titles/discs/70000101", "70000001", "Disc 1", "True", "False", "true", "2026-01-01", "2026-06-01", "2025-05-01", "", "2008");
            // An empty parentId leaves ShowParent false, and the cover id is the last segment of
            // the movie URL.
            table.Rows.Add("http://api.netflix.com/catalog/titles/movies/60000001", "", "The Long Road", "False", "True", "False", "", "", "", "2024-01-01", "2004");

            GUIListItem disc = processor.ProcessMovieInfo(8, new ArrayList(), table.Rows[0]);
            var info = (MovieInfo)disc.TVTag;
            Assert.Equal("dvd_instant.png", disc.IconImage);
            Assert.Equal("70000001|70000001|70000001|True|True", string.Join("|", info.CoverId, info.MovieId, info.ParentId, info.ShowParent, info.IsSeries));
            Assert.Equal(new DateTime(2026, 6, 1), info.AvailableTo);
            Assert.Equal(new DateTime(2025, 5, 1), info.DVDAvailable);
            Assert.Equal(covers + "70000001.jpg", disc.ThumbnailImage);

            GUIListItem movie = processor.ProcessMovieInfo(10, new ArrayList(), table.Rows[1]);
            info = (MovieInfo)movie.TVTag;
            Assert.Equal("bluray.png", movie.IconImage);
            Assert.Equal("60000001|False|False|10", string.Join("|", info.CoverId, info.ShowParent, info.IsSeries, info.ButtonIndex));
            Assert.Equal(new DateTime(2024, 1, 1), info.BlurayAvailable);
        }

        [Fact]
        public void SelectionSetsTheDetails()
        {
            GUIListItem item = processor.ProcessItem(new QueueItem(null, XElement.Parse(QueueXml)), 2, new ArrayList(), true);
            processor.item_OnItemSelected(item, null);
            // #starrating doubles the 3.8 average to 7.6; #blurayvideo stays empty because the
            // formats offer only DVD and instant.
            Assert.Equal("The Long Road|2004|121 Min|PG-13|3.8|7.6|True||True|available now", string.Join("|", Property("#movietitle"), Property("#movieyear"), Property("#movieruntime"), Property("#movierated"), Property("#movierating"), Property("#starrating"), Property("#dvdvideo"), Property("#blurayvideo"), Property("#instantvideo"), Property("#availability")));
            Assert.Equal(covers + "60000001.jpg", Property("#detailcover"));
            Assert.Equal("", Property("#detailBackground"));

            // The web service lists (8, 10, 18, ...) clear runtime, rated and rating.
            string backdrop = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\BackDrops\60000001BD.jpg";
            // A backdrop named <cover id>BD.jpg is published as #detailBackground only when the
            // file exists.
            Directory.CreateDirectory(Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\BackDrops");
            File.WriteAllText(backdrop, "");
            ((MovieInfo)item.TVTag).ButtonIndex = 8;
            processor.item_OnItemSelected(item, null);
            Assert.Equal("||", Property("#movieruntime") + "|" + Property("#movierated") + "|" + Property("#movierating"));
            Assert.Equal(backdrop, Property("#detailBackground"));
        }

        [Fact]
        public void EpisodesTakeWholeMinutesAndTheWatchedMark()
        {
            // Constructing MyNetFlixData first creates the file and its schema, so the watched
            // table exists for the insert.
            using (new MyNetFlixData())
            using (var connection = new SqliteConnection("Data Source=" + Path.Combine(Config.GetFolder(Config.Dir.Database), "MyNetFlix.db3")))
            {
                connection.Open();
                // Marks only the first episode as watched, which the first item's IsPlayed
                // reflects.
                new SqliteCommand("INSERT INTO watched VALUES ('http://api.netflix.com/catalog/titles/programs/70000011')", connection).ExecuteNonQuery();
            }
            XElement episodes = XElement.Parse("<catalog_titles>" +
                "<catalog_title><id>http://api.netflix.com/catalog/titles/programs/70000011</id><title short='Pilot' regular='Show: Pilot'/><runtime>2700</runtime><release_year>2008</release_year><category scheme='http://api.netflix.com/categories/tv_ratings' label='TV-PG' term='TV-PG'/></catalog_title>" +
                "<catalog_title><id>http://api.netflix.com/catalog/titles/programs/70000012</id><title short='Short' regular='Show: Short'/><runtime>59</runtime><release_year>2009</release_year></catalog_title></catalog_titles>");
            // The episodes have no box art, so they take the parent's CoverId 70000001 for their
            // covers.
            var parent = new MovieInfo { Id = "http://api.netflix.com/catalog/titles/series/70000001", CoverId = "70000001" };
            var facade = new GUIFacadeControl();
            var series = new SeriesProcessor();

            series.ShowEpisodes(episodes, 3, new ArrayList(), parent, ref facade);
            Assert.Equal(2, facade.Count);
            // Runtime is truncated to whole minutes: 2700 seconds gives 45, and 59 seconds gives
            // 0.
            Assert.Equal("Pilot|instant.png|True|45|TV-PG", string.Join("|", facade[0].Label, facade[0].IconImage, facade[0].IsPlayed, ((MovieInfo)facade[0].TVTag).Runtime, ((MovieInfo)facade[0].TVTag).Rating));
            Assert.Equal("False|0", facade[1].IsPlayed + "|" + ((MovieInfo)facade[1].TVTag).Runtime);
            Assert.Equal(covers + "70000001.jpg", facade[1].ThumbnailImage);
            Assert.Equal("Pilot|45 Min", Property("#movietitle") + "|" + Property("#movieruntime"));

            // The first item is published once an instance.
            series.ShowEpisodes(new XElement("catalog_titles", episodes.Elements().Last()), 3, new ArrayList(), parent, ref facade);
            // The title is still Pilot, because a SeriesProcessor publishes its first item only
            // once.
            Assert.Equal("Pilot", Property("#movietitle"));
            // Selecting an item publishes it directly, whatever was published before.
            series.seriesitem_OnItemSelected(facade[1], null);
            Assert.Equal("Short|2009|0 Min", Property("#movietitle") + "|" + Property("#movieyear") + "|" + Property("#movieruntime"));
        }

        [Fact]
        public void DataFindsTrailersAndWatchedTitles()
        {
            using (var data = new MyNetFlixData())
            {
                Assert.Empty(data.GetWatchedMovies());
                Assert.Equal("", data.GetTrailer("The Long Road"));
                using (var connection = new SqliteConnection("Data Source=" + Path.Combine(Config.GetFolder(Config.Dir.Database), "MyNetFlix.db3")))
                {
                    connection.Open();
                    // The doubled quote stores an apostrophe; GetTrailer then finds the title
                    // through its parameter without any escaping.
                    new SqliteCommand("INSERT INTO trailers VALUES ('The Baker''s Daughter', 'http://t/1'); INSERT INTO watched VALUES ('a'); INSERT INTO watched VALUES ('b')", connection).ExecuteNonQuery();
                }
                Assert.Equal("http://t/1", data.GetTrailer("The Baker's Daughter"));
                // The watched refs come back in the order they were inserted.
                Assert.Equal(new[] { "a", "b" }, data.GetWatchedMovies());
            }
        }
    }
}
