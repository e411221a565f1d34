/*
 * Drives the plug-in's main window, where every list is shown in the one facade control. On page
 * load it runs a one-time sign-in when no access token is stored, then lists the disc queue
 * through the same click handler the buttons use. Each button id picks a source: a user list from
 * the shared NetFlixQueue, the RSS top picks, the web service's DataSets, or a keyboard search.
 * The source's entries are turned into GUIListItems by the shared MovieProcessor and handed to
 * Show. Clicking an entry in the facade opens it through Open, which replaces the list with a
 * person's films or a title's episodes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using ClrExtensions.Net.Rest;
using MediaPortal.Dialogs;
using MediaPortal.GUI.Library;
using MyNetFlix.Common;
using MyNetFlix.NetFlix;
using WrapNetflix;

namespace MyNetFlix
{
    /// <summary>
    /// The plug-in's window. On page load it signs in once and lists the disc queue; each button
    /// lists its titles through the processors, and opening a person or a title with episodes
    /// lists its films or its episodes.
    /// </summary>
    public class MyNetFlixMain : Controls
    {
        /// <summary>
        /// One connection and one lazily built User serve every listing, so the stored token is
        /// read only the first time a user list is needed.
        /// </summary>
        NetFlixQueue queue = new NetFlixQueue();
        MovieProcessor processor = new MovieProcessor();
        /// <summary>
        /// The same list is handed to every processor call in this window, across all listings.
        /// </summary>
        ArrayList coverThreads = new ArrayList();

        public override int GetID
        {
            // A fixed window id; the setter discards assignments so the id cannot change.
            get { return 7511; }
            set { }
        }

        public override bool Init()
        {
            // Loads the skin file from the current skin's folder; the host uses the returned
            // result.
            return Load(GUIGraphicsContext.Skin + @"\MyNetFlix.xml");
        }

        protected override void OnPageLoad()
        {
            base.OnPageLoad();
            try
            {
                // Settings.Token is null only while the token file is missing, so the permission
                // dialog appears just until a token has been saved.
                if (Settings.Token == null)
                {
                    RequestToken requestToken = queue.Con.GetRequestToken();
                    GUIDialogYesNo dialog = (GUIDialogYesNo)GUIWindowManager.GetWindow((int)Window.WINDOW_DIALOG_YES_NO);
                    dialog.SetHeading("Netflix sign-in");
                    dialog.SetLine(1, "Allow MyNetFlix at " + requestToken.PermissionUrl + " and confirm.");
                    dialog.DoModal(GetID);
                    // Declining returns before anything is listed, so the next page load asks
                    // again.
                    if (!dialog.IsConfirmed)
                        return;
                    Settings.Token = requestToken.ConvertToAccessToken();
                }
                // Runs the same switch as a press of the disc button, so the first list comes from
                // the normal click path.
                OnClicked(dvdButton.GetID, dvdButton, MediaPortal.GUI.Library.Action.ActionType.ACTION_SELECT_ITEM);
            }
            catch (Exception ex)
            {
                // A failure in sign-in or in the first listing is only logged, and the window
                // stays open.
                Log.Error("MyNetFlixMain:OnPageLoad: Error signing in: " + ex.Message);
            }
        }

        protected override void OnClicked(int controlId, GUIControl control, MediaPortal.GUI.Library.Action.ActionType actionType)
        {
            base.OnClicked(controlId, control, actionType);
            try
            {
                // A click on the facade opens the selected entry instead of loading a new list.
                if (controlId == facadeQueue.GetID)
                {
                    Open(facadeQueue.SelectedListItem);
                    return;
                }
                IEnumerable<GUIListItem> items;
                switch (controlId)
                {
                    // The queue is refreshed before it is read. Only this list passes true, so the
                    // icon follows the queue item's own format category; the tests show Blu-ray
                    // giving bluray_instant.png where the formats alone give dvd_instant.png.
                    case 2:
                        queue.GetDiscQueue().Refresh();
                        items = queue.GetDiscQueue().Select(item => processor.ProcessItem(item, 2, coverThreads, true));
                        break;
                    case 3:
                        queue.User.InstantQueue.Refresh();
                        items = queue.User.InstantQueue.Select(item => processor.ProcessItem(item, 3, coverThreads, false));
                        break;
                    case 5:
                        queue.User.AtHome.Refresh();
                        items = queue.User.AtHome.Select(item => processor.ProcessItem(item, 5, coverThreads, false));
                        break;
                    case 6:
                        items = queue.User.GetRentalHistory(RentalHistoryType.All, 100).Select(item => processor.ProcessHistoryItem(item, 6, coverThreads));
                        break;
                    case 7:
                        // A null answer becomes an empty list, so the facade is cleared instead of
                        // throwing; a ref without "movie" is handled as a series.
                        items = (queue.User.GetRecommedations(100, TitleExpansions.Formats) ?? Enumerable.Empty<RecommendationItem>())
                            .Select(item => processor.ProcessRecommendationItem(item, 7, !item.TitleRef.Contains("movie"), coverThreads));
                        break;
                    case 12:
                        // Distinct asks for each title's rating once, even when the history holds
                        // several rentals of that title.
                        List<string> refs = queue.User.GetRentalHistory(RentalHistoryType.All, 100).Select(item => item.TitleRef).Distinct().ToList();
                        items = queue.User.GetRatings(refs).Select(item => processor.ProcessRatingItem(item, 12, !item.TitleRef.Contains("movie"), coverThreads));
                        break;
                    case 18:
                        items = new RSS().GetTop(-1).Select(info => processor.ProcessTopPicks(info, coverThreads));
                        break;
                    case 8:
                        // The button index travels into each MovieInfo, and selection uses it to
                        // clear runtime, rated and rating for web-service lists.
                        items = Rows(new MyNetFlix.info.mynetflix.MyNetFlix().GetNewDVD(), 8);
                        break;
                    case 10:
                        items = Rows(new MyNetFlix.info.mynetflix.MyNetFlix().GetUpcomingDVD(), 10);
                        break;
                    case 4:
                        items = Search();
                        break;
                    default:
                        // Any other control leaves the facade untouched.
                        return;
                }
                Show(items);
            }
            catch (Exception ex)
            {
                Log.Error("MyNetFlixMain:OnClicked: Error listing " + controlId + " : " + ex.Message);
            }
        }

        /// <summary>
        /// Clears the facade and adds the items that were built.
        /// </summary>
        void Show(IEnumerable<GUIListItem> items)
        {
            // The Select chains are lazy, so network calls and item building happen here.
            // Materialising before Clear keeps the old list on screen if building fails, and null
            // items are dropped.
            List<GUIListItem> built = items.Where(item => item != null).ToList();
            facadeQueue.Clear();
            foreach (GUIListItem item in built)
                facadeQueue.Add(item);
        }

        IEnumerable<GUIListItem> Rows(DataSet set, int buttonIndex)
        {
            // Only the DataSet's first table is read.
            return set.Tables[0].Rows.Cast<DataRow>().Select(row => processor.ProcessMovieInfo(buttonIndex, coverThreads, row));
        }

        /// <summary>
        /// The catalog titles and the people whose names hold the typed text.
        /// </summary>
        IEnumerable<GUIListItem> Search()
        {
            VirtualKeyboard keyboard = (VirtualKeyboard)GUIWindowManager.GetWindow((int)Window.WINDOW_VIRTUAL_KEYBOARD);
            keyboard.Reset();
            keyboard.DoModal(GetID);
            // Cancelling yields an empty list, which Show turns into a cleared facade.
            if (!keyboard.IsConfirmed)
                return Enumerable.Empty<GUIListItem>();
            var items = new List<GUIListItem>();
            // Takes at most 25 titles from offset 0, then appends at most 25 matching people.
            foreach (XElement element in queue.Con.RequestXmlResource(NetflixUrls.GetCatalogTitles(keyboard.Text, 0, 25, TitleExpansions.Formats), null).Elements("catalog_title"))
            {
                CatalogTitle title = CatalogTitle.ParseEntry(queue.Con, element);
                items.Add(processor.ProcessSearchItem(title, 4, !title.TitleRef.Contains("movie"), "", coverThreads, 0));
            }
            var people = new XmlDocument();
            people.LoadXml(queue.Con.RequestResource(NetflixUrls.GetCatalogPeople(keyboard.Text, 0, 25), null));
            foreach (XmlNode person in people.SelectNodes("/people/person"))
                items.Add(processor.ProcessActorInfo(person));
            return items;
        }

        /// <summary>
        /// A person lists the films of their filmography; a title with episodes lists its episodes
        /// from the instant queue, and its child titles elsewhere.
        /// </summary>
        void Open(GUIListItem item)
        {
            // An entry whose tag is neither a person nor a title with episodes opens nothing.
            ActorInfo actor = item.TVTag as ActorInfo;
            MovieInfo info = item.TVTag as MovieInfo;
            if (actor != null)
            {
                DataSet films = actor.GetMovies();
                // The web service's rows carry no runtime or rating, like the other web service lists.
                if (films != null)
                    Show(Rows(films, 31));
            }
            else if (info != null && info.HasEpisodes)
            {
                QueryParameter expand = TitleExpansions.Formats.ToQueryParameter();
                // The format expansion is appended as a query string, so each episode comes back
                // with its formats.
                XElement episodes = queue.Con.RequestXmlResource(new RestCall(RestVerb.GET, info.EpisodesLink + "?" + expand.Name + "=" + expand.Value), null);
                // For the instant queue, SeriesProcessor fills the cleared facade itself. Other
                // lists show the child titles as series entries that carry the parent's info.
                if (info.ButtonIndex == instantButton.GetID)
                {
                    facadeQueue.Clear();
                    new SeriesProcessor().ShowEpisodes(episodes, info.ButtonIndex, coverThreads, info, ref facadeQueue);
                }
                else
                    Show(episodes.Elements("catalog_title").Select(e => processor.ProcessSearchItem(CatalogTitle.ParseEntry(queue.Con, e), info.ButtonIndex, true, coverThreads, info)));
            }
        }
    }
}
