/*
 * Turns catalog titles from several sources into MediaPortal list items: queue entries, rental
 * history, search results, recommendations, ratings, stored favorites rows, top picks and actor
 * XML nodes. It also publishes a selected title's details as skin properties. The builders for
 * service items fill a MovieInfo, read format flags and availability dates from the item's XML
 * through GetDvdFormats, choose an icon and a thumbnail path, attach item_OnItemSelected, and
 * store the MovieInfo in TVTag. Those builders reset the scratch fields itemId, coverURL and
 * coverId, set them from the current title, then call GetCovers, which reads those fields, so that
 * call must come after they are set. Cover downloads started as threads are appended to the
 * caller's coverThread list.
 */
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Xml;

using MediaPortal.Configuration;
using MediaPortal.GUI.Library;
using MyNetFlix.Common;
using MyNetFlix.Database;
using MyNetFlix.NetFlix;
using WrapNetflix;


namespace MyNetFlix.NetFlix
{
    /// <summary>
    /// Each builder writes its result into the shared lItem field and returns that field, so every
    /// call overwrites the item from the previous call.
    /// </summary>
    class MovieProcessor : Controls
    {
        /// <summary>
        /// Set to null when building fails, so a failed call returns null and not the item left
        /// over from an earlier call.
        /// </summary>
        GUIListItem lItem;
        public GUIFacadeControl facade;
        ArrayList dvdListing = new ArrayList();

        /// <summary>
        /// Processes Catalog Items Coming from Netflix Queue
        /// </summary>
        public GUIListItem ProcessItem(QueueItem item, int buttonIndex, ArrayList coverThread, bool bDVDQueue)
        {
            // Created before both try blocks, so the second block and GetCovers still get an
            // object when the box-art block throws part way.
            MovieInfo info = new MovieInfo();

            // Clearing the scratch fields keeps the previous title's cover id and URL from
            // reaching this title's GetCovers call if the box-art lookup below throws.
            itemId = "";
            coverURL = "";
            coverId = "";

            try
            {
                // Keeps everything after the last slash. For example "a/b/70123" gives "70123".
                // With no slash, LastIndexOf returns -1, so Remove(0, 0) keeps the whole id.
                itemId = item.Id.Remove(0, item.Id.LastIndexOf("/") + 1);
                coverURL = item.get_BoxArt(BoxArtSize.Large).AbsoluteUri;
                // Takes the file name without its extension, between the last slash and the last
                // dot. For a URL ending "/large/777.jpg" the length is the dot index minus the
                // slash index minus 1, giving "777". If the last dot comes before the last slash,
                // the length is negative and Substring throws, so coverId stays empty.
                coverId = coverURL.Substring(coverURL.LastIndexOf("/") + 1, coverURL.LastIndexOf(".") - coverURL.LastIndexOf("/") - 1);

                info.Id = item.Id;
                info.CoverId = coverId;

                // Episode data is recorded only when the service supplies a link. The second
                // ProcessSearchItem overload copies these two fields from a parent instead.
                if ((item.EpisodesLink) != null)
                {
                    info.HasEpisodes = true;
                    info.EpisodesLink = item.EpisodesLink.Id;
                }

                // The trailer lookup shares this try block with the box art, so a box-art failure
                // skips it, while fields assigned before the failure keep their values.
                info.Trailer = data.GetTrailer(item.Title);
            }
            catch (Exception ex)
            {
                // A failure here is only logged. The second block still runs with whatever info
                // fields were set before the exception.
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessItem: Error getting boxart: " + ex.Message);
            }

            try
            {
                info.MovieId = itemId;
                // Any TitleRef without the substring "movie" is treated as a series.
                info.IsSeries = (item.TitleRef.Contains("movie"))?false:true;
                // The three flags are cleared first because GetDvdFormats only ever sets them to
                // true.
                info.IsDVD = false;
                info.IsBluRay = false;
                info.IsInstant = false;

                // get dvd formats
                GetDvdFormats(item.Source.ToString(), item.FormatsLink.Source.ToString(), ref info);

                // Stores the name of the item's runtime type.
                info.Type = item.GetType().Name;
                info.TitleRef = item.TitleRef;
                // Shows the user's own rating when one exists, otherwise the average rating.
                if (item.UserRating == Rating.None)
                    info.MovieRating = item.AverageRating.ToString();
                else
                    info.MovieRating = item.UserRating.ToString();

                // A zero or negative index leaves ButtonIndex at its MovieInfo default.
                // item_OnItemSelected uses ButtonIndex to decide whether the rating fields are
                // shown.
                if (buttonIndex > 0)
                    info.ButtonIndex = buttonIndex;

                // An empty title is not copied into info, but the list label below still uses
                // item.Title directly.
                if (item.Title != "")
                {
                    info.Title = item.Title;
                }

                if (item.ReleaseYear.HasValue)
                {
                    info.Year = item.ReleaseYear.Value;
                }

                // Only positive queue positions are stored.
                if (item.Position > 0)
                    info.Position = item.Position;

                // An MPAA rating takes precedence over a TV rating, and only the first entry of
                // either list is used.
                if(item.MpaaRatings.Count > 0)
                {
                    info.Rating = item.MpaaRatings[0];
                }
                else if(item.TvRatings.Count > 0)
                {
                    info.Rating = item.TvRatings[0];
                }

                // TotalMinutes is formatted as a string, so a 1 h 35 min runtime gives "95".
                if (item.Runtime.HasValue)
                    info.Runtime = item.Runtime.Value.TotalMinutes.ToString();

                lItem = new GUIListItem(item.Title);

                string icon = "";
                // In the disc queue the icon depends on the first delivery format plus the instant
                // flag, not on IsDVD or IsBluRay. Any other first format leaves the icon empty. An
                // empty format list throws here, so no item is returned.
                if (bDVDQueue)
                {
                    if (item.DeliveryFormats[0] == "DVD" && info.IsInstant == false)
                        icon = "dvd.png";
                    else if (item.DeliveryFormats[0] == "DVD" && info.IsInstant == true)
                        icon = "dvd_instant.png";
                    else if (item.DeliveryFormats[0] == "Blu-ray" && info.IsInstant == true)
                        icon = "bluray_instant.png";
                    else if (item.DeliveryFormats[0] == "Blu-ray" && info.IsInstant == false)
                        icon = "bluray.png";
                }
                else
                {
                    // Seven of the eight flag combinations map to an icon; when all three flags
                    // are false the icon stays "". For example DVD and instant without Blu-ray
                    // gives "dvd_instant.png".
                    if (info.IsDVD == true && info.IsBluRay == true && info.IsInstant == true)
                        icon = "all.png";
                    else if (info.IsDVD == true && info.IsBluRay == true && info.IsInstant == false)
                        icon = "dvd_bluray.png";
                    else if (info.IsDVD == true && info.IsBluRay == false && info.IsInstant == false)
                        icon = "dvd.png";
                    else if (info.IsDVD == true && info.IsBluRay == false && info.IsInstant == true)
                        icon = "dvd_instant.png";
                    else if (info.IsDVD == false && info.IsBluRay == true && info.IsInstant == true)
                        icon = "bluray_instant.png";
                    else if (info.IsDVD == false && info.IsBluRay == true && info.IsInstant == false)
                        icon = "bluray.png";
                    else if (info.IsDVD == false && info.IsBluRay == false && info.IsInstant == true)
                        icon = "instant.png";
                }
                lItem.IconImage = icon;

                // Prefers the large cover "<id>L.jpg" in the thumbs folder. The id falls back to
                // MovieId when CoverId is empty.
                string LCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + "L.jpg";
                if (!File.Exists(LCover))
                {
                    // The plain cover path is used without checking that the file exists, so it
                    // may name a file that GetCovers has not finished fetching.
                    lItem.ThumbnailImage = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + ".jpg";
                }
                else
                {
                    lItem.ThumbnailImage = LCover;
                }

                // Selecting the item calls item_OnItemSelected, which finds its data through the
                // TVTag set on the next line.
                lItem.OnItemSelected += new MediaPortal.GUI.Library.GUIListItem.ItemSelectedHandler(item_OnItemSelected);
                // TVTag is the only link from the list item back to its MovieInfo.
                // item_OnItemSelected casts it back to MovieInfo.
                lItem.TVTag = info;
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessItem: Error setting list item: " + ex.Message);
                // Discards a partly built item, so callers receive null for this title.
                lItem = null;
            }
            // This runs even if building the item failed. In that case no item is returned.
            GetCovers(info, ref coverThread);

            // Returns null when the second block failed.
            return lItem;
        }

        /// <summary>
        /// Processes Catalog Items Coming from Netflix Rental Histories
        /// </summary>
        public GUIListItem ProcessHistoryItem(RentalHistoryItem item, int buttonIndex, ArrayList coverThread)
        {
            // Rental history follows the ProcessItem flow, with these differences: no episode
            // data, IsSeries left at its default, no queue position, and the icon always comes
            // from the three format flags.
            MovieInfo info = new MovieInfo();

            itemId = "";
            coverURL = "";
            coverId = "";

            try
            {
                // Keeps the id segment after the last slash, as in ProcessItem.
                itemId = item.Id.Remove(0, item.Id.LastIndexOf("/") + 1);
                coverURL = item.get_BoxArt(BoxArtSize.Large).AbsoluteUri;
                coverId = coverURL.Substring(coverURL.LastIndexOf("/") + 1, coverURL.LastIndexOf(".") - coverURL.LastIndexOf("/") - 1);

                info.Id = item.Id;
                info.CoverId = coverId;
                info.Trailer = data.GetTrailer(item.Title);
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessItem: Error getting boxart: " + ex.Message);
            }

            try
            {
                // IsSeries is never set for history items.
                info.MovieId = itemId;
                info.IsDVD = false;
                info.IsBluRay = false;
                info.IsInstant = false;

                // get dvd formats
                GetDvdFormats(item.Source.ToString(), item.FormatsLink.Source.ToString(), ref info);

                info.Type = item.GetType().Name;
                info.TitleRef = item.TitleRef;
                // History always shows the average rating, even when the user has rated the title.
                info.MovieRating = item.AverageRating.ToString();

                if (buttonIndex > 0)
                    info.ButtonIndex = buttonIndex;

                if (item.Title != "")
                {
                    info.Title = item.Title;
                }

                if (item.ReleaseYear.HasValue)
                {
                    info.Year = item.ReleaseYear.Value;
                }

                if (item.MpaaRatings.Count > 0)
                {
                    info.Rating = item.MpaaRatings[0];
                }
                else if (item.TvRatings.Count > 0)
                {
                    info.Rating = item.TvRatings[0];
                }
                if (item.Runtime.HasValue)
                    info.Runtime = item.Runtime.Value.TotalMinutes.ToString();

                lItem = new GUIListItem(item.Title);

                string icon = "";
                // Icon choice from the format flags. All false leaves no icon.
                if (info.IsDVD == true && info.IsBluRay == true && info.IsInstant == true)
                    icon = "all.png";
                else if (info.IsDVD == true && info.IsBluRay == true && info.IsInstant == false)
                    icon = "dvd_bluray.png";
                else if (info.IsDVD == true && info.IsBluRay == false && info.IsInstant == false)
                    icon = "dvd.png";
                else if (info.IsDVD == true && info.IsBluRay == false && info.IsInstant == true)
                    icon = "dvd_instant.png";
                else if (info.IsDVD == false && info.IsBluRay == true && info.IsInstant == true)
                    icon = "bluray_instant.png";
                else if (info.IsDVD == false && info.IsBluRay == true && info.IsInstant == false)
                    icon = "bluray.png";
                else if (info.IsDVD == false && info.IsBluRay == false && info.IsInstant == true)
                    icon = "instant.png";
            
                lItem.IconImage = icon; 

                // Large cover if present, otherwise the plain cover path. MovieId is used when
                // CoverId is empty.
                string LCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + "L.jpg";
                if (!File.Exists(LCover))
                {
                    lItem.ThumbnailImage = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + ".jpg";
                }
                else
                {
                    lItem.ThumbnailImage = LCover;
                }

                lItem.OnItemSelected += new MediaPortal.GUI.Library.GUIListItem.ItemSelectedHandler(item_OnItemSelected);
                lItem.TVTag = info;
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessItem: Error setting list item: " + ex.Message);
                // Failure yields null, but the cover check below still runs with the scratch
                // fields from the first block.
                lItem = null;
            }
            // Must follow the first block, because GetCovers reads coverId and coverURL set there.
            GetCovers(info, ref coverThread);

            return lItem;
        }

        /// <summary>
        /// Processes Items (Series) coming from Search URL
        /// </summary>
        public GUIListItem ProcessSearchItem(CatalogTitle item, int buttonIndex, bool isSeries, string parentId, ArrayList coverThread, int positionId)
        {
            // The caller supplies the series flag, the parent id and the list position, rather
            // than these being derived from the item.
            MovieInfo info = new MovieInfo();

            itemId = "";
            coverURL = "";
            coverId = "";

            try
            {
                itemId = item.Id.Remove(0, item.Id.LastIndexOf("/") + 1);
                coverURL = item.get_BoxArt(BoxArtSize.Large).AbsoluteUri;
                coverId = coverURL.Substring(coverURL.LastIndexOf("/") + 1, coverURL.LastIndexOf(".") - coverURL.LastIndexOf("/") - 1);

                info.Id = item.Id;
                info.CoverId = coverId;
                info.IsSeries = isSeries;
                info.ParentId = parentId;
                // Here Type is set inside the box-art block, so it stays unset when the box-art
                // lookup throws before this line.
                info.Type = item.GetType().Name;

                // A positionId of 0 means no position. Any other value, including a negative one,
                // is stored.
                if(positionId != 0)
                    info.Position = positionId;

                // The episode link is copied so that item_OnItemSelected and later screens can see
                // that episodes exist.
                if ((item.EpisodesLink) != null)
                {
                    info.HasEpisodes = true;
                    info.EpisodesLink = item.EpisodesLink.Id;
                }

                // The trailer is looked up by title. A failure above skips it.
                info.Trailer = data.GetTrailer(item.Title);
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessSearchItem: Error getting boxart: " + ex.Message);
            }

            try
            {
                info.MovieId = itemId;
                info.IsDVD = false;
                info.IsBluRay = false;
                info.IsInstant = false;

                // get dvd formats
                GetDvdFormats(item.Source.ToString(), item.FormatsLink.Source.ToString(), ref info);

                info.TitleRef = item.TitleRef;
                // Search results always show the average rating.
                info.MovieRating = item.AverageRating.ToString();

                if (buttonIndex > 0)
                    info.ButtonIndex = buttonIndex;

                if (item.Title != "")
                {
                    info.Title = item.Title;
                }

                if (item.ReleaseYear.HasValue)
                {
                    info.Year = item.ReleaseYear.Value;
                }

                if (item.MpaaRatings.Count > 0)
                {
                    info.Rating = item.MpaaRatings[0];
                }
                else if (item.TvRatings.Count > 0)
                {
                    info.Rating = item.TvRatings[0];
                }
                if (item.Runtime.HasValue)
                    info.Runtime = item.Runtime.Value.TotalMinutes.ToString();

                lItem = new GUIListItem(item.Title);

                string icon = "";
                // Same three-flag icon mapping as the other builders.
                if (info.IsDVD == true && info.IsBluRay == true && info.IsInstant == true)
                    icon = "all.png";
                else if (info.IsDVD == true && info.IsBluRay == true && info.IsInstant == false)
                    icon = "dvd_bluray.png";
                else if (info.IsDVD == true && info.IsBluRay == false && info.IsInstant == false)
                    icon = "dvd.png";
                else if (info.IsDVD == true && info.IsBluRay == false && info.IsInstant == true)
                    icon = "dvd_instant.png";
                else if (info.IsDVD == false && info.IsBluRay == true && info.IsInstant == true)
                    icon = "bluray_instant.png";
                else if (info.IsDVD == false && info.IsBluRay == true && info.IsInstant == false)
                    icon = "bluray.png";
                else if (info.IsDVD == false && info.IsBluRay == false && info.IsInstant == true)
                    icon = "instant.png";

                lItem.IconImage = icon;


                // The thumbnail prefers the large cover file when it already exists.
                string LCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + "L.jpg";
                if (!File.Exists(LCover))
                {
                    lItem.ThumbnailImage = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + ".jpg";
                }
                else
                {
                    lItem.ThumbnailImage = LCover;
                }

                lItem.OnItemSelected += new MediaPortal.GUI.Library.GUIListItem.ItemSelectedHandler(item_OnItemSelected);
                lItem.TVTag = info;
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessSearchItem: Error setting list item: " + ex.Message);
                // No item is returned, but GetCovers below still runs.
                lItem = null;
            }
            GetCovers(info, ref coverThread);

            return lItem;
        }

        /// <summary>
        /// Processes Items (movies) coming from Search URL
        /// </summary>
        public GUIListItem ProcessSearchItem(CatalogTitle item, int buttonIndex, bool isSeries, ArrayList coverThread, MovieInfo parentInfo)
        {
            // Builds an item for a title under a parent: the parent's Id, episode link, MovieId
            // and Position are copied onto the child.
            MovieInfo info = new MovieInfo();

            itemId = "";
            coverURL = "";
            coverId = "";

            try
            {
                itemId = item.Id.Remove(0, item.Id.LastIndexOf("/") + 1);
                coverURL = item.get_BoxArt(BoxArtSize.Large).AbsoluteUri;
                coverId = coverURL.Substring(coverURL.LastIndexOf("/") + 1, coverURL.LastIndexOf(".") - coverURL.LastIndexOf("/") - 1);

                info.Id = item.Id;
                info.CoverId = coverId;
                info.IsSeries = isSeries;
                // parentInfo must be non-null. Otherwise this line throws, the rest of the block
                // is skipped, and the second block fails again at parentInfo.MovieId.
                info.ParentId = parentInfo.Id;
                info.Type = item.GetType().Name;

                // Episode data comes from the parent, not from this item's own link.
                if (parentInfo.HasEpisodes)
                {
                    info.HasEpisodes = true;
                    info.EpisodesLink = parentInfo.EpisodesLink;
                }

                info.Trailer = data.GetTrailer(item.Title);
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessSearchItem: Error getting boxart: " + ex.Message);
            }

            try
            {
                // MovieId is the parent's, so when CoverId is empty the thumbnail and the detail
                // cover fall back to the parent's id.
                info.MovieId = parentInfo.MovieId;
                info.IsDVD = false;
                info.IsBluRay = false;
                info.IsInstant = false;

                // get dvd formats
                GetDvdFormats(item.Source.ToString(), item.FormatsLink.Source.ToString(), ref info);

                info.TitleRef = item.TitleRef;
                info.MovieRating = item.AverageRating.ToString();

                if (buttonIndex > 0)
                    info.ButtonIndex = buttonIndex;

                if (item.Title != "")
                {
                    info.Title = item.Title;
                }

                if (item.ReleaseYear.HasValue)
                {
                    info.Year = item.ReleaseYear.Value;
                }

                // Copied without any check, so a parent position of 0 is also stored.
                info.Position = parentInfo.Position;

                if (item.MpaaRatings.Count > 0)
                {
                    info.Rating = item.MpaaRatings[0];
                }
                else if (item.TvRatings.Count > 0)
                {
                    info.Rating = item.TvRatings[0];
                }
                if (item.Runtime.HasValue)
                    info.Runtime = item.Runtime.Value.TotalMinutes.ToString();

                lItem = new GUIListItem(item.Title);

                string icon = "";
                // Icon mapping from the three format flags.
                if (info.IsDVD == true && info.IsBluRay == true && info.IsInstant == true)
                    icon = "all.png";
                else if (info.IsDVD == true && info.IsBluRay == true && info.IsInstant == false)
                    icon = "dvd_bluray.png";
                else if (info.IsDVD == true && info.IsBluRay == false && info.IsInstant == false)
                    icon = "dvd.png";
                else if (info.IsDVD == true && info.IsBluRay == false && info.IsInstant == true)
                    icon = "dvd_instant.png";
                else if (info.IsDVD == false && info.IsBluRay == true && info.IsInstant == true)
                    icon = "bluray_instant.png";
                else if (info.IsDVD == false && info.IsBluRay == true && info.IsInstant == false)
                    icon = "bluray.png";
                else if (info.IsDVD == false && info.IsBluRay == false && info.IsInstant == true)
                    icon = "instant.png";

                lItem.IconImage = icon;

                // The large cover wins when present.
                string LCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + "L.jpg";
                if (!File.Exists(LCover))
                {
                    lItem.ThumbnailImage = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + ".jpg";
                }
                else
                {
                    lItem.ThumbnailImage = LCover;
                }

                lItem.OnItemSelected += new MediaPortal.GUI.Library.GUIListItem.ItemSelectedHandler(item_OnItemSelected);
                lItem.TVTag = info;
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessSearchItem: Error setting list item: " + ex.Message);
                lItem = null;
            }
            // GetCovers uses this title's own coverId and coverURL, not the parent's.
            GetCovers(info, ref coverThread);

            return lItem;
        }

        /// <summary>
        /// Processes Catalog Items Coming from Netflix Recommendations
        /// </summary>
        public GUIListItem ProcessRecommendationItem(RecommendationItem item, int buttonIndex, bool isSeries, ArrayList coverThread)
        {
            // Recommendation items take the series flag from the caller and always show the
            // average rating.
            MovieInfo info = new MovieInfo();
            
            itemId = "";
            coverURL = "";
            coverId = "";

            try
            {
                itemId = item.Id.Remove(0, item.Id.LastIndexOf("/") + 1);
                coverURL = item.get_BoxArt(BoxArtSize.Large).AbsoluteUri;
                coverId = coverURL.Substring(coverURL.LastIndexOf("/") + 1, coverURL.LastIndexOf(".") - coverURL.LastIndexOf("/") - 1);

                info.Id = item.Id;
                info.CoverId = coverId;
                // isSeries comes from the caller, not from TitleRef.
                info.IsSeries = isSeries;

                info.Trailer = data.GetTrailer(item.Title);
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessRecommendationItem: Error getting boxart: " + ex.Message);
            }

            try
            {
                info.MovieId = itemId;
                info.IsDVD = false;
                info.IsBluRay = false;
                info.IsInstant = false;

                // get dvd formats
                GetDvdFormats(item.Source.ToString(), item.FormatsLink.Source.ToString(), ref info);

                info.Type = item.GetType().Name;
                info.TitleRef = item.TitleRef;
                // The average rating is shown, since a recommendation has no user rating to
                // prefer.
                info.MovieRating = item.AverageRating.ToString();

                if (buttonIndex > 0)
                    info.ButtonIndex = buttonIndex;

                if (item.Title != "")
                {
                    info.Title = item.Title;
                }

                if (item.ReleaseYear.HasValue)
                {
                    info.Year = item.ReleaseYear.Value;
                }

                if (item.MpaaRatings.Count > 0)
                {
                    info.Rating = item.MpaaRatings[0];
                }
                else if (item.TvRatings.Count > 0)
                {
                    info.Rating = item.TvRatings[0];
                }
                if (item.Runtime.HasValue)
                    info.Runtime = item.Runtime.Value.TotalMinutes.ToString();


                lItem = new GUIListItem(item.Title);

                string icon = "";
                // Icon mapping from the three format flags.
                if (info.IsDVD == true && info.IsBluRay == true && info.IsInstant == true)
                    icon = "all.png";
                else if (info.IsDVD == true && info.IsBluRay == true && info.IsInstant == false)
                    icon = "dvd_bluray.png";
                else if (info.IsDVD == true && info.IsBluRay == false && info.IsInstant == false)
                    icon = "dvd.png";
                else if (info.IsDVD == true && info.IsBluRay == false && info.IsInstant == true)
                    icon = "dvd_instant.png";
                else if (info.IsDVD == false && info.IsBluRay == true && info.IsInstant == true)
                    icon = "bluray_instant.png";
                else if (info.IsDVD == false && info.IsBluRay == true && info.IsInstant == false)
                    icon = "bluray.png";
                else if (info.IsDVD == false && info.IsBluRay == false && info.IsInstant == true)
                    icon = "instant.png";

                lItem.IconImage = icon;

                // The thumbnail prefers the large cover file.
                string LCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + "L.jpg";
                if (!File.Exists(LCover))
                {
                    lItem.ThumbnailImage = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + ".jpg";
                }
                else
                {
                    lItem.ThumbnailImage = LCover;
                }

                lItem.OnItemSelected += new MediaPortal.GUI.Library.GUIListItem.ItemSelectedHandler(item_OnItemSelected);
                lItem.TVTag = info;
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessRecommendationItem: Error setting list item: " + ex.Message);
                // A null return means the title is skipped. Covers are still checked below.
                lItem = null;
            }
            GetCovers(info, ref coverThread);
            return lItem;
        }

        /// <summary>
        /// Processes Catalog Items Coming from Netflix Ratings
        /// </summary>
        public GUIListItem ProcessRatingItem(RatingItem item, int buttonIndex, bool isSeries, ArrayList coverThread)
        {
            // Like ProcessRecommendationItem, but the list label is prefixed with the user's own
            // rating.
            MovieInfo info = new MovieInfo();

            itemId = "";
            coverURL = "";
            coverId = "";

            // Defaults to 0, so a rating value outside the switch cases still produces a numeric
            // prefix.
            int rating = 0;

            try
            {
                itemId = item.Id.Remove(0, item.Id.LastIndexOf("/") + 1);
                coverURL = item.get_BoxArt(BoxArtSize.Large).AbsoluteUri;
                coverId = coverURL.Substring(coverURL.LastIndexOf("/") + 1, coverURL.LastIndexOf(".") - coverURL.LastIndexOf("/") - 1);

                info.Id = item.Id;
                info.CoverId = coverId;
                info.IsSeries = isSeries;

                info.Trailer = data.GetTrailer(item.Title);
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessRecommendationItem: Error getting boxart: " + ex.Message);
            }

            try
            {
                info.MovieId = itemId;
                info.IsDVD = false;
                info.IsBluRay = false;
                info.IsInstant = false;

                // get dvd formats
                GetDvdFormats(item.Source.ToString(), item.FormatsLink.Source.ToString(), ref info);

                info.Type = item.GetType().Name;
                info.TitleRef = item.TitleRef;
                info.MovieRating = item.AverageRating.ToString();

                if (buttonIndex > 0)
                    info.ButtonIndex = buttonIndex;

                if (item.Title != "")
                {
                    info.Title = item.Title;
                }

                if (item.ReleaseYear.HasValue)
                {
                    info.Year = item.ReleaseYear.Value;
                }

                if (item.MpaaRatings.Count > 0)
                {
                    info.Rating = item.MpaaRatings[0];
                }
                else if (item.TvRatings.Count > 0)
                {
                    info.Rating = item.TvRatings[0];
                }
                if (item.Runtime.HasValue)
                    info.Runtime = item.Runtime.Value.TotalMinutes.ToString();

                // Maps the integer value of UserRating: 1 to 5 stay as they are, while 0 and -1
                // both become 0. For example a value of 4 gives the label "4 - Title".
                switch ((int)item.UserRating)
                { 
                   case 5:
                       rating = 5;
                       break;
                   case 4:
                       rating = 4;
                       break;               
                    case 3:
                       rating = 3;
                       break;
                   case 2:
                       rating = 2;
                       break;
                   case 1:
                       rating = 1;
                       break;
                   case 0:
                       rating = 0;
                       break;
                   case -1:
                       rating = 0;
                       break;                   
                }

                // The rating prefix is part of the label text itself, so it appears wherever the
                // label is shown.
                lItem = new GUIListItem(rating.ToString() + " - " + item.Title);

                string icon = "";
                // Icon mapping from the three format flags.
                if (info.IsDVD == true && info.IsBluRay == true && info.IsInstant == true)
                    icon = "all.png";
                else if (info.IsDVD == true && info.IsBluRay == true && info.IsInstant == false)
                    icon = "dvd_bluray.png";
                else if (info.IsDVD == true && info.IsBluRay == false && info.IsInstant == false)
                    icon = "dvd.png";
                else if (info.IsDVD == true && info.IsBluRay == false && info.IsInstant == true)
                    icon = "dvd_instant.png";
                else if (info.IsDVD == false && info.IsBluRay == true && info.IsInstant == true)
                    icon = "bluray_instant.png";
                else if (info.IsDVD == false && info.IsBluRay == true && info.IsInstant == false)
                    icon = "bluray.png";
                else if (info.IsDVD == false && info.IsBluRay == false && info.IsInstant == true)
                    icon = "instant.png";

                lItem.IconImage = icon;

                // The thumbnail prefers the large cover file.
                string LCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + "L.jpg";
                if (!File.Exists(LCover))
                {
                    lItem.ThumbnailImage = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + ".jpg";
                }
                else
                {
                    lItem.ThumbnailImage = LCover;
                }

                lItem.OnItemSelected += new MediaPortal.GUI.Library.GUIListItem.ItemSelectedHandler(item_OnItemSelected);
                lItem.TVTag = info;
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessRecommendationItem: Error setting list item: " + ex.Message);
                lItem = null;
            }
            // Cover check with the scratch fields set in the first block.
            GetCovers(info, ref coverThread);
            return lItem;
        }

        /// <summary>
        /// Processes Items From Favorites
        /// </summary>
        public GUIListItem ProcessMovieInfo(int buttonIndex, ArrayList coverThread, DataRow row)
        {
            // Builds an item from a stored favorites row instead of a service object. The format
            // flags and dates come from columns, and no GetDvdFormats call is made. The cover
            // download is handled here rather than by GetCovers.
            MovieInfo info = new MovieInfo();

            itemId = "";
            coverURL = "";
            coverId = "";
            
            try
            {
                // Fixed base location for box art. The cover id and ".jpg" are appended below.
                coverURL = "http://cdn-3.nflximg.com/us/boxshots/large/";

                info.Id = row["movieId"].ToString();

                // Ids containing "discs", "programs" or "series" with a stored parentId take the
                // parent's id, unchanged, as cover id and set ShowParent. All other ids use the
                // segment after the last slash.
                if (row["movieId"].ToString().Contains("discs") || row["movieId"].ToString().Contains("programs") || row["movieId"].ToString().Contains("series"))
                {
                    if (row["parentId"].ToString() != "")
                    {
                        info.ParentId = row["parentId"].ToString();
                        info.ShowParent = true;
                        info.CoverId = row["parentId"].ToString();
                    }
                    else
                    {
                        info.CoverId = row["movieId"].ToString().Remove(0, row["movieId"].ToString().LastIndexOf("/") + 1);
                    }

                }
                else
                {
                    info.CoverId = row["movieId"].ToString().Remove(0, row["movieId"].ToString().LastIndexOf("/") + 1);
                }

                // If an earlier line in this block throws, coverURL is left as the bare base
                // location.
                coverURL = coverURL + info.CoverId + ".jpg";

                info.HasEpisodes = false;
                info.Trailer = data.GetTrailer(row["title"].ToString());
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessMovieInfo: Error getting boxart: " + ex.Message);
            }

            try
            {
                // MovieId equals CoverId here, so it can be the parent's id.
                info.MovieId = info.CoverId;
                info.IsSeries = (row["movieId"].ToString().Contains("movie"))?false:true;
                // Type is fixed to this value for every stored row, whatever kind of item was
                // saved.
                info.Type = "RecommendationItem";

                // The stored flags must parse as "True" or "False", case-insensitively. Any other
                // value, or an empty or unparsable releaseYear, throws and no item is returned for
                // this call.
                info.IsDVD = bool.Parse(row["isDVD"].ToString());
                info.IsBluRay = bool.Parse(row["isBluray"].ToString());
                info.IsInstant = bool.Parse(row["isInstant"].ToString());

                // The instant dates are read only when the title is instant and the start column
                // is non-empty. The end column is then parsed as well, so an empty end column
                // throws.
                if (info.IsInstant && row["instantAvailableFrom"].ToString() != "")
                {
                    info.AvailableFrom = DateTime.Parse(row["instantAvailableFrom"].ToString());
                    info.AvailableTo   = DateTime.Parse(row["instantAvailableTo"].ToString());
                }

                // Empty date columns are skipped, leaving the MovieInfo defaults.
                if (row["dvdAvailable"].ToString() != "")
                {
                    info.DVDAvailable = DateTime.Parse(row["dvdAvailable"].ToString());
                }

                if (row["blurayAvailable"].ToString() != "")
                {
                    info.BlurayAvailable = DateTime.Parse(row["blurayAvailable"].ToString());
                }


                info.TitleRef = row["movieId"].ToString();

                // Unlike the other builders, ButtonIndex is assigned even when it is 0.
                info.ButtonIndex = buttonIndex;
                info.Title = row["title"].ToString();
                info.Year = int.Parse(row["releaseYear"].ToString());

                // The label comes from the stored title column.
                lItem = new GUIListItem(info.Title);

                string icon = "";
                // Icon mapping from the stored flags.
                if (info.IsDVD == true && info.IsBluRay == true && info.IsInstant == true)
                    icon = "all.png";
                else if (info.IsDVD == true && info.IsBluRay == true && info.IsInstant == false)
                    icon = "dvd_bluray.png";
                else if (info.IsDVD == true && info.IsBluRay == false && info.IsInstant == false)
                    icon = "dvd.png";
                else if (info.IsDVD == true && info.IsBluRay == false && info.IsInstant == true)
                    icon = "dvd_instant.png";
                else if (info.IsDVD == false && info.IsBluRay == true && info.IsInstant == true)
                    icon = "bluray_instant.png";
                else if (info.IsDVD == false && info.IsBluRay == true && info.IsInstant == false)
                    icon = "bluray.png";
                else if (info.IsDVD == false && info.IsBluRay == false && info.IsInstant == true)
                    icon = "instant.png";

                lItem.IconImage = icon;


                // The thumbnail prefers the large cover file.
                string LCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + "L.jpg";
                if (!File.Exists(LCover))
                {
                    lItem.ThumbnailImage = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + ".jpg";
                }
                else
                {
                    lItem.ThumbnailImage = LCover;
                }

                lItem.OnItemSelected += new MediaPortal.GUI.Library.GUIListItem.ItemSelectedHandler(item_OnItemSelected);
                lItem.TVTag = info;
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessItem: Error setting list item: " + ex.Message);
                // A failed row returns null, but the cover block below still runs.
                lItem = null;
            }

            // GetCovers reads the coverId field, which this method leaves empty, so the download
            // check uses info.CoverId here. It has its own try so a failed row can still queue its
            // cover.
            try
            {
                string cover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + info.CoverId + ".jpg";
                string LCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + info.CoverId + "L.jpg";
                // Backdrops are kept in a separate folder with the suffix "BD".
                string bdCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\BackDrops\" + info.CoverId + "BD.jpg";

                // Rows without a cover id never start a download.
                if (info.CoverId != "")
                {
                    // Together with the inner test, a fetch starts when the backdrop is missing,
                    // or when both the large and plain covers are missing. If the backdrop and
                    // plain cover exist but the large one does not, nothing is fetched.
                    if (!File.Exists(bdCover) || !File.Exists(LCover))
                    {
                        if (!File.Exists(bdCover) || !File.Exists(cover))
                        {
                            this.cover.getCover(coverURL, info.CoverId, true, info.Title, info.Year);
                            // The same Cover object is reused, so the value added is whatever
                            // startThread holds right after this getCover call.
                            coverThread.Add(this.cover.startThread);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessItem: Error getting coverart: " + ex.Message);
            }
            return lItem;
        }

        /// <summary>
        /// Builds a label-only item from an actor node: the text of its "name" child and the id
        /// from its "id" child. There is no try block, so a missing child throws to the caller.
        /// There is no icon, thumbnail or selection handler, and TVTag holds an ActorInfo rather
        /// than a MovieInfo.
        /// </summary>
        public GUIListItem ProcessActorInfo(XmlNode xNode)
        { 
            ActorInfo info = new ActorInfo(); // create new item and add it to the list 
            lItem = new GUIListItem(xNode["name"].InnerText);
            info.ActorID = xNode["id"].InnerText;
            lItem.TVTag = info;
            return lItem;
        }



        /// <summary>
        /// Scratch values shared between each builder and GetCovers. The builders reset them to ""
        /// at the start, so they describe only the title being built.
        /// </summary>
        string itemId = "";
        string coverURL = "";
        string coverId = "";
        /// <summary>
        /// Stays true until the first GetCovers call on this instance. That call alone takes the
        /// getImageFromUrl path.
        /// </summary>
        bool bFirst = true;
        
        /// <summary>
        /// One Cover object serves every request this instance makes.
        /// </summary>
        Cover cover = new Cover();

        /// <summary>
        /// Used only for trailer lookups by title.
        /// </summary>
        MyNetFlixData data = new MyNetFlixData();

        /// <summary>
        /// Reads availability and format data from two XML strings and writes it into info. avail
        /// is the item's own source XML. formats is the XML of its formats link. Dates are stored
        /// as Unix seconds and converted from 1970-01-01, so available_from="86400" becomes
        /// 1970-01-02 00:00.
        /// </summary>
        private void GetDvdFormats(string avail,string formats,ref MovieInfo info)
        {
            DateTime origin = new DateTime(1970, 1, 1, 0, 0, 0);

            XmlDocument xdDoc = new XmlDocument();
            // A null XmlResolver stops the parser from loading external DTDs or entities
            // referenced in the received XML.
            xdDoc.XmlResolver = null;
            xdDoc.LoadXml(avail);
            // Only category elements directly under a queue_item root are examined. Any other root
            // matches nothing and leaves Availability unchanged.
            XmlNodeList xnNodes = xdDoc.SelectNodes("/queue_item/category");
            foreach (XmlNode xnNode in xnNodes)
            {
                // The first category whose scheme contains "availability" wins. A category without
                // a scheme attribute throws, and the caller's second try block catches it, so no
                // item is returned.
                if (xnNode.Attributes["scheme"].Value.Contains("availability"))
                {
                    info.Availability = xnNode.InnerText;
                    break;
                }
            }

            XmlDocument formatDoc = new XmlDocument();
            formatDoc.XmlResolver = null;
            formatDoc.LoadXml(formats);
            foreach (XmlNode xnNode in formatDoc.SelectNodes("/link/delivery_formats/availability"))
            {

                // Every child of an availability element must carry a term attribute, which
                // selects the format. Unknown terms are ignored.
                foreach (XmlNode xnNode2 in xnNode)
                {
                    switch (xnNode2.Attributes["term"].InnerText)
                    {
                        case "instant":
                            // The dates are read from the parent availability element, not from
                            // the category child that names the format.
                            if (xnNode.Attributes["available_from"] != null)
                            {
                                // The instant flag is set if either a start or an end date is
                                // present.
                                info.AvailableFrom = origin.AddSeconds(double.Parse(xnNode.Attributes["available_from"].InnerText));
                                info.IsInstant = true;                                                                    
                            }
                            if(xnNode.Attributes["available_until"] != null)
                            {
                                info.AvailableTo = origin.AddSeconds(double.Parse(xnNode.Attributes["available_until"].InnerText));
                                info.IsInstant = true;  
                            }
                            break;
                        // DVD and Blu-ray need only a start date to be flagged as available.
                        case "DVD":
                            if (xnNode.Attributes["available_from"] != null)
                            {
                                info.DVDAvailable = origin.AddSeconds(double.Parse(xnNode.Attributes["available_from"].InnerText));
                                info.IsDVD = true;  
                            }
                            break;
                        case "Blu-ray":
                            if (xnNode.Attributes["available_from"] != null)
                            {
                                info.BlurayAvailable = origin.AddSeconds(double.Parse(xnNode.Attributes["available_from"].InnerText));
                                info.IsBluRay = true; 
                            }
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Processes Items On Top Picks Page
        /// </summary>
        public GUIListItem ProcessTopPicks(MovieInfo movieInfo, ArrayList coverThread)
        {
            // Wraps an already filled MovieInfo from the top picks page. The method assigns button
            // index 18 and a trailer, fetches covers directly, and returns null if anything
            // throws.
            try
            {
                GUIListItem pItem = new GUIListItem(movieInfo.Title);
                // Fixed base location for box art. CoverId and ".jpg" are appended below.
                string boxArtUrl = "http://cdn-3.nflximg.com/us/boxshots/large/";
                string icon = "";
                #region Set Icon
                // Icon mapping from the flags on the supplied MovieInfo.
                if (movieInfo.IsDVD == true && movieInfo.IsBluRay == true && movieInfo.IsInstant == true)
                    icon = "all.png";
                else if (movieInfo.IsDVD == true && movieInfo.IsBluRay == true && movieInfo.IsInstant == false)
                    icon = "dvd_bluray.png";
                else if (movieInfo.IsDVD == true && movieInfo.IsBluRay == false && movieInfo.IsInstant == false)
                    icon = "dvd.png";
                else if (movieInfo.IsDVD == true && movieInfo.IsBluRay == false && movieInfo.IsInstant == true)
                    icon = "dvd_instant.png";
                else if (movieInfo.IsDVD == false && movieInfo.IsBluRay == true && movieInfo.IsInstant == true)
                    icon = "bluray_instant.png";
                else if (movieInfo.IsDVD == false && movieInfo.IsBluRay == true && movieInfo.IsInstant == false)
                    icon = "bluray.png";
                else if (movieInfo.IsDVD == false && movieInfo.IsBluRay == false && movieInfo.IsInstant == true)
                    icon = "instant.png";
                #endregion
                // Index 18 makes item_OnItemSelected clear the runtime and rating properties for
                // these items.
                movieInfo.ButtonIndex = 18;
                pItem.IconImage = icon;
                // This modifies the caller's MovieInfo, which is also the object stored in TVTag
                // below.
                movieInfo.Trailer = data.GetTrailer(movieInfo.Title);
                pItem.OnItemSelected += new MediaPortal.GUI.Library.GUIListItem.ItemSelectedHandler(item_OnItemSelected);
                pItem.TVTag = movieInfo; 
                // If CoverId is empty the URL ends in just ".jpg", but no download is started for
                // an empty id.
                boxArtUrl = boxArtUrl + movieInfo.CoverId + ".jpg";

                string cover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + movieInfo.CoverId + ".jpg";
                string LCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + movieInfo.CoverId + "L.jpg";
                string bdCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\BackDrops\" + movieInfo.CoverId + "BD.jpg";

                if (movieInfo.CoverId != "")
                {
                    // A fetch starts when the backdrop is missing, or when both the large and
                    // plain covers are missing.
                    if (!File.Exists(bdCover) || !File.Exists(LCover))
                    {
                        if (!File.Exists(bdCover) || !File.Exists(cover))
                        {
                            this.cover.getCover(boxArtUrl, movieInfo.CoverId, true, movieInfo.Title, movieInfo.Year);
                            // Records the download thread in the caller's list.
                            coverThread.Add(this.cover.startThread);
                        }
                    }
                }


                // Checked after the fetch request, so a large cover that is still downloading is
                // not used yet.
                if (!File.Exists(LCover))
                {
                    pItem.ThumbnailImage = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (movieInfo.CoverId != "" ? movieInfo.CoverId : movieInfo.MovieId) + ".jpg";
                }
                else
                {
                    pItem.ThumbnailImage = LCover;
                }

                return pItem;
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlixMain:OnButtonPress: Error retreiving Top Picks : " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Decides whether to download cover art, using the scratch fields coverId and coverURL set
        /// by the calling builder. Only Title and Year are taken from info. It swallows and logs
        /// any error, so a cover failure never affects the list item.
        /// </summary>
        private void GetCovers(MovieInfo info, ref ArrayList coverThread)
        {
            try
            {
                string cover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + coverId + ".jpg";
                string LCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + coverId + "L.jpg";
                // The folder name differs in case from the other backdrop paths in this class.
                string bdCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Backdrops\" + coverId + "BD.jpg";
                // On First Run show coverart to confirm search
                if (bFirst)
                {
                    // The two nested tests request a download when the backdrop is missing, or
                    // when both the large and plain covers are missing.
                    if (!File.Exists(bdCover) || !File.Exists(LCover))
                    {
                        if (!File.Exists(bdCover) || !File.Exists(cover))
                        {
                            // The first call uses getImageFromUrl and adds nothing to coverThread.
                            this.cover.getImageFromUrl(coverURL, coverId,true,info.Title,info.Year);
                        }
                    }
                    // Cleared even when no download was needed, so only the very first call on
                    // this instance can take this path.
                    bFirst = false;
                }
                else
                {
                    // Later calls use the same condition as the first call.
                    if (!File.Exists(bdCover) || !File.Exists(LCover))
                    {
                        if (!File.Exists(bdCover) || !File.Exists(cover))
                        {
                            this.cover.getCover(coverURL, coverId,true,info.Title,info.Year);
                            // The thread is added so the caller can track the download. The Cover
                            // object is shared, so this is the thread from the call just made.
                            coverThread.Add(this.cover.startThread);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessItem: Error getting coverart: " + ex.Message);
            }
        }
        #region MediaPortal handlers & properties
        /// <summary>
        /// Sets Detailed Attributes when item is selected
        /// </summary>
        public void item_OnItemSelected(GUIListItem item, MediaPortal.GUI.Library.GUIControl parent)
        {
            // Starts as a fresh object so the catch block can log even when TVTag is not a
            // MovieInfo. In that case the cast throws and the logged id is that of the fresh
            // object.
            MovieInfo info = new MovieInfo();

            try
            {
                // Items built by ProcessActorInfo hold an ActorInfo, so selecting one ends in the
                // catch block.
                info = (MovieInfo)item.TVTag;

                // These button indexes clear runtime, rated, rating and stars instead of filling
                // them. Index 18 is the one ProcessTopPicks assigns.
                if(info.ButtonIndex == 8 || info.ButtonIndex == 10 || info.ButtonIndex == 31 || info.ButtonIndex == 32 || info.ButtonIndex == 33 || info.ButtonIndex == 18)
                {
                    GUIPropertyManager.SetProperty("#movieruntime", "");
                    GUIPropertyManager.SetProperty("#movierated", "");
                    GUIPropertyManager.SetProperty("#movierating", "");
                    GUIPropertyManager.SetProperty("#starrating", "");
                }
                else
                {
                    // The runtime is shown as minutes with a " Min" suffix, for example "95 Min".
                    GUIPropertyManager.SetProperty("#movieruntime", info.Runtime + " Min");
                    GUIPropertyManager.SetProperty("#movierated", info.Rating);
                    GUIPropertyManager.SetProperty("#movierating", info.MovieRating);

                    // The star property is twice the rating, so "3.5" gives 7. A rating that fails
                    // to parse throws, and the cover, title, year and format properties below keep
                    // their previous values for this selection.
                    decimal stars = decimal.Parse(info.MovieRating) * 2;
                    GUIPropertyManager.SetProperty("#starrating", stars.ToString());

                }

                // The detail views fall back to MovieId when CoverId is empty, matching the list
                // thumbnails.
                string LCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + "L.jpg";
                string bdCover = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\BackDrops\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + "BD.jpg";

                // A missing backdrop clears the property instead of leaving the previous title's
                // backdrop.
                if (!File.Exists(bdCover))
                {
                    GUIPropertyManager.SetProperty("#detailBackground", "");
                }
                else
                {
                    GUIPropertyManager.SetProperty("#detailBackground", bdCover);
                }

                // The detail cover prefers the large file. The plain path is used without an
                // existence check.
                if (!File.Exists(LCover))
                {
                    GUIPropertyManager.SetProperty("#detailcover", Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + ".jpg");
                }
                else
                {
                    GUIPropertyManager.SetProperty("#detailcover", LCover);
                }

                // Title and year come from the MovieInfo, not from the list label, which may carry
                // a rating prefix.
                GUIPropertyManager.SetProperty("#movietitle", info.Title);

                GUIPropertyManager.SetProperty("#movieyear", info.Year.ToString());

                // The format properties are set to "True" when available, otherwise to an empty
                // string, so the skin can test for non-empty values.
                if (info.IsBluRay)
                    GUIPropertyManager.SetProperty("#blurayvideo", "True");
                else
                    GUIPropertyManager.SetProperty("#blurayvideo", "");

                if (info.IsDVD)
                    GUIPropertyManager.SetProperty("#dvdvideo", "True");
                else
                    GUIPropertyManager.SetProperty("#dvdvideo", "");

                if (info.IsInstant)
                    GUIPropertyManager.SetProperty("#instantvideo", "True");
                else
                    GUIPropertyManager.SetProperty("#instantvideo", "");

                // An empty availability string clears the property.
                if (info.Availability != "")
                    GUIPropertyManager.SetProperty("#availability", info.Availability);
                else
                    GUIPropertyManager.SetProperty("#availability", "");

            }
            catch (Exception ex)
            {
                // Selection errors are logged at info level, and the skin properties keep whatever
                // values were set before the failure.
                Log.Info("MyNetFlixMain:item_OnItemSelected: Error Retreiving info for " + (info != null ? info.MovieId : "") + " : Error" + ex.Message);
            }
        }
        #endregion
    }
}
