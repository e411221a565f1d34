/*
 * Turns the catalog_title elements of a series' episode XML into list items for a MediaPortal
 * facade, each carrying an episode MovieInfo built partly from the parent series. ShowEpisodes
 * marks episodes that appear in the watched list from MyNetFlixData. It adds each item to both the
 * facade and the returned list. It also hooks seriesitem_OnItemSelected, so selecting an item
 * publishes its title, year, runtime and rating as skin properties, while SetFirst publishes the
 * first added episode up front.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.Xml.Linq;
using MyNetFlix;
using MediaPortal.GUI.Library;
using MediaPortal.Configuration;

namespace MyNetFlix.NetFlix
{
    class SeriesProcessor
    {
       /// <summary>
       /// Nothing sets this back to true. After one successful SetFirst, later ShowEpisodes calls
       /// on the same instance publish nothing up front.
       /// </summary>
       bool bFirst= true;
        public SeriesProcessor()
        {
          
        }
      
      /// <summary>
      /// Returns the items it added in XML order, and lstQueue receives the same items. parentInfo
      /// supplies the screen format, parent id and cover id. An error outside the per-episode
      /// blocks ends the loop and returns what was built so far.
      /// </summary>
      public List<GUIListItem> ShowEpisodes(XElement episodes, int  buttonIndex, System.Collections.ArrayList coverThread,MovieInfo parentInfo, ref GUIFacadeControl lstQueue)
      {
         List<GUIListItem> items = new List<GUIListItem>();
      
        MyNetFlix.Database.MyNetFlixData m_db = new MyNetFlix.Database.MyNetFlixData();
   
        // The watched list is read once and the database closed before the loop. Membership is
        // tested by TitleRef.
        List<string> strwatched = m_db.GetWatchedMovies();
        m_db.Dispose();
        try
        {
            GUIListItem item = null;
            foreach (var c_title in episodes.Elements("catalog_title"))
            { 
                  MovieInfo info = new MovieInfo();
                  // A failure here is only logged. The episode still goes on to the next block
                  // with whatever fields were already set.
                  try
                  {
                    info.IsSeries = true;
                    info.IsEpisode = true;
                    info.Id = c_title.Element("id").Value;
                    info.TitleRef = c_title.Element("id").Value;
                    info.ScreenFormat = parentInfo.ScreenFormat;               
                    // MovieId is the id after its last slash, so an id ending in /series/99/123
                    // gives 123.
                    info.MovieId = info.Id.Remove(0,info.Id.LastIndexOf("/") + 1);
                    info.ParentId = parentInfo.Id;
                    info.CoverId = parentInfo.CoverId;
                  }
                  catch (Exception exr)  
                  {
                      MediaPortal.GUI.Library.Log.Error("MyNetFlix:ShowEpisodes: Error getting boxart: " + exr.Message);
                  }
                  try
                  {
                            // The title text comes from the title element's first attribute. A
                            // missing title, runtime or release_year element, or a category
                            // without attributes, throws inside this block, and the continue below
                            // then drops the episode.
                            item = new GUIListItem(c_title.Element("title").FirstAttribute.Value);
                            
                             info.Title = c_title.Element("title").FirstAttribute.Value;
                             info.ButtonIndex = buttonIndex;
                             // Integer division by 60 truncates, so 2700 gives 45 and 119 gives 1.
                             int iRuntime = int.Parse(c_title.Element("runtime").Value)/60;
                             info.Runtime = iRuntime.ToString();
                             info.IsInstant = true;
                             
                              info.Type = "RecommendationItem";
                             if(!c_title.Element("release_year").IsEmpty)
                                info.Year = int.Parse(c_title.Element("release_year").Value);
                             
                             foreach(var category in c_title.Elements("category"))
                             {
                                // This matches on the category's whole XML text. The rating is the
                                // last attribute of the last category mentioning tv_ratings; with
                                // none, Rating keeps whatever MovieInfo held.
                                if(category.ToString().Contains("tv_ratings"))
                                {
                                      info.Rating = category.LastAttribute.Value; 
                                }
                             }
                           string strIcon = "";
                             // Each combination of the three format flags has its own icon name.
                             // Because IsInstant was set true above, only the four instant
                             // branches can match here.
                             if (info.IsDVD && info.IsBluRay && info.IsInstant)
                              strIcon = "all.png";
                             else if (info.IsDVD && info.IsBluRay && !(info.IsInstant))
                                 strIcon = "dvd_bluray.png";
                             else if (info.IsDVD && !(info.IsBluRay) && !(info.IsInstant))
                                 strIcon = "dvd.png";
                             else if (info.IsDVD && !(info.IsBluRay) && (info.IsInstant))
                                 strIcon = "dvd_instant.png";
                             else if (!(info.IsDVD) && (info.IsBluRay) && (info.IsInstant))
                                 strIcon = "bluray_instant.png";
                             else if (!(info.IsDVD) && (info.IsBluRay) && !(info.IsInstant))
                                 strIcon = "bluray.png";
                             else if (!(info.IsDVD) && !(info.IsBluRay) && (info.IsInstant))
                                 strIcon = "instant.png";

                            item.IconImage = strIcon;
                             
                             // Prefers the large cover: CoverId 70 looks for Covers\70L.jpg and
                             // falls back to Covers\70.jpg without checking that it exists. An
                             // empty CoverId uses MovieId instead.
                             string strFileLCover = MediaPortal.Configuration.Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + "L.jpg";
                             if (!System.IO.File.Exists(strFileLCover))
                             {
                                item.ThumbnailImage = MediaPortal.Configuration.Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + (info.CoverId != "" ? info.CoverId : info.MovieId) + ".jpg";
                             }
                             else
                             {
                                item.ThumbnailImage = strFileLCover;
                             }

                             item.OnItemSelected += new GUIListItem.ItemSelectedHandler(seriesitem_OnItemSelected);
                             item.TVTag = info;
                        }
                        catch (Exception extl)
                        {
                            MediaPortal.GUI.Library.Log.Error("MyNetFlix:ShowEpisodes: Error setting list item: " + extl.Message);
                            // An episode whose item could not be built is not listed.
                            continue;
                        }

                        try
                        {
                            if (strwatched.Contains(info.TitleRef))
                            {
                                item.IsPlayed = true;
                            }
                             // The facade add comes first, so if it throws, the item is neither
                             // returned nor passed to SetFirst.
                             lstQueue.Add(item);
                             items.Add(item);
                        
                              // Until one is published, each added item is tried in turn, so the
                              // first episode is what gets published.
                              if (bFirst)
                              {
                                  SetFirst(info);
                                  
                              }
                        }
                        catch (Exception exfnlist)
                        {
                            MediaPortal.GUI.Library.Log.Error("MyNetFlix:ShowEpisodes: Error adding list item: " + exfnlist.Message);
                        }
                }       
        }
        catch (Exception ex)
        {
            MediaPortal.GUI.Library.Log.Error("MyNetFlixMain:ShowEpisodes: Error " +  ex.Message);
        }
        
        return items;
      }  
        
        
        
        public void seriesitem_OnItemSelected(GUIListItem item, GUIControl parent)
        {
        MovieInfo info = new MovieInfo();
        try
        {
            // The cast throws if TVTag holds something other than a MovieInfo. A null TVTag gives
            // a null info and the next line throws, which is why the log guards against null.
            info = (MovieInfo)item.TVTag;
             GUIPropertyManager.SetProperty("#movietitle", info.Title);
          GUIPropertyManager.SetProperty("#movieyear", info.Year.ToString());
          GUIPropertyManager.SetProperty("#movieruntime", info.Runtime + " Min");
          GUIPropertyManager.SetProperty("#movierated", info.Rating);
        }
        catch (Exception t)
        {
            Log.Info("MyNetFlixMain:seriesitem_OnItemSelected: Error Retreiving info for {0} : Error{1}" , info != null ? info.MovieId : "" , t.Message);
        }
        }
        #region Private Methods
        /// <summary>
        /// Publishes the same four properties as seriesitem_OnItemSelected, and clears bFirst only
        /// after all four are set.
        /// </summary>
        private void SetFirst(MovieInfo info)
        {
          try
          {      

          GUIPropertyManager.SetProperty("#movietitle", info.Title);
          GUIPropertyManager.SetProperty("#movieyear", info.Year.ToString());
          GUIPropertyManager.SetProperty("#movieruntime", info.Runtime + " Min");
          GUIPropertyManager.SetProperty("#movierated", info.Rating);
          bFirst = false;
          }
          catch (Exception ex)
          {
             MediaPortal.GUI.Library.Log.Error("MyNetFlix:ProcessItem: Error setting First Item: " + ex.Message);
          }
            
          }
      #endregion
     
   }
}
