/*
 * Downloads a Netflix RSS top list chosen by a genre number, then matches its items against movie
 * rows from the MyNetFlix web service to build MovieInfo objects. GetTop fetches the feed through
 * GetWebPage and sends the last path segment of each item link to GetMovieList. It keys the
 * returned table on its first column and looks up each item title in it. Items that cannot be
 * matched or parsed are logged and left out, so the list can be shorter than the feed.
 */
using System;
using System.Net;
using System.Windows.Forms;
using System.Data;
using System.Xml;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Text;
using System.Collections;

using MyNetFlix;
using MediaPortal.GUI.Library;
using MediaPortal.Util;
using MediaPortal.Configuration;
using MediaPortal.Dialogs;

  namespace MyNetFlix.NetFlix
  {
    public class RSS
    {
       #region Constants
        
        /// <summary>
        /// These are the feed addresses. GetTop maps -1 to the Top 100 feed and 1 through 20 to
        /// these Top 25 feeds, in declaration order.
        /// </summary>
        private const string RSSTop100 = "http://rss.netflix.com/Top100RSS";
        private const string RSSTop25Action="http://rss.netflix.com/Top25RSS?gid=296";
        private const string RSSTop25Anime="http://rss.netflix.com/Top25RSS?gid=623";
        private const string RSSTop25Bluray="http://rss.netflix.com/Top25RSS?gid=2444";
        private const string RSSTop25Children="http://rss.netflix.com/Top25RSS?gid=302";
        private const string RSSTop25Classics="http://rss.netflix.com/Top25RSS?gid=306";
        private const string RSSTop25Comedy="http://rss.netflix.com/Top25RSS?gid=307";
        private const string RSSTop25Documentary="http://rss.netflix.com/Top25RSS?gid=864";
        private const string RSSTop25Drama="http://rss.netflix.com/Top25RSS?gid=315";
        private const string RSSTop25Faith="http://rss.netflix.com/Top25RSS?gid=2108";
        private const string RSSTop25Foreign="http://rss.netflix.com/Top25RSS?gid=2514";
        private const string RSSTop25Gay="http://rss.netflix.com/Top25RSS?gid=330";
        private const string RSSTop25Horror="http://rss.netflix.com/Top25RSS?gid=338";
        private const string RSSTop25Independent="http://rss.netflix.com/Top25RSS?gid=343";
        private const string RSSTop25Music="http://rss.netflix.com/Top25RSS?gid=2310";
        private const string RSSTop25Romance="http://rss.netflix.com/Top25RSS?gid=371";
        private const string RSSTop25Sci="http://rss.netflix.com/Top25RSS?gid=373";
        private const string RSSTop25Special="http://rss.netflix.com/Top25RSS?gid=2223";
        private const string RSSTop25Sports="http://rss.netflix.com/Top25RSS?gid=2190";
        private const string RSSTop25Television="http://rss.netflix.com/Top25RSS?gid=2197";
        private const string RSSTop25Thrillers="http://rss.netflix.com/Top25RSS?gid=387";
        #endregion
        
      /// <summary>
      /// iGenre picks the feed: -1 for the Top 100, or 1 to 20 for a genre's Top 25. Any other
      /// value downloads nothing and leaves strWebData empty when it reaches LoadXml, which rejects
      /// an empty string. A failed download also leaves it empty.
      /// </summary>
      public List<MovieInfo> GetTop(int iGenre)
      {
        string strWebData = "";
        switch(iGenre)
        {
            case -1:
                GetWebPage(RSSTop100, out strWebData);
                break; 
            case 1:
                 GetWebPage(RSSTop25Action,out strWebData);
                break;
            case 2:
                GetWebPage(RSSTop25Anime,out strWebData);
                break;
            case 3:
                GetWebPage(RSSTop25Bluray,out strWebData);
                break;
            case 4:
                GetWebPage(RSSTop25Children,out strWebData);
                break;
            case 5:
                GetWebPage(RSSTop25Classics,out strWebData);
                break;
            case 6:
                GetWebPage(RSSTop25Comedy,out strWebData);
                break;
            case 7:
                GetWebPage(RSSTop25Documentary,out strWebData);
                break;
             case 8:
                GetWebPage(RSSTop25Drama,out strWebData);
                break;
            case 9:
                GetWebPage(RSSTop25Faith,out strWebData);
                break;
            case 10:
                GetWebPage(RSSTop25Foreign,out strWebData);
                break;
            case 11:
                GetWebPage(RSSTop25Gay,out strWebData);
                break;
            case 12:
                GetWebPage(RSSTop25Horror,out strWebData);
                break;
            case 13:
                GetWebPage(RSSTop25Independent,out strWebData);
                break;
            case 14:
                GetWebPage(RSSTop25Music,out strWebData);
                break;
            case 15:
                GetWebPage(RSSTop25Romance,out strWebData);
                break;
            case 16:
                GetWebPage(RSSTop25Sci,out strWebData);
                break;
            case 17:
                GetWebPage(RSSTop25Special,out strWebData);
                break;
            case 18:
                GetWebPage(RSSTop25Sports,out strWebData);
                break;
            case 19:
                GetWebPage(RSSTop25Television,out strWebData);
                break;
            case 20:
                GetWebPage(RSSTop25Thrillers,out strWebData);
                break;   
        }
        
        XmlDocument doDoc = new XmlDocument();
                     
        doDoc.LoadXml(strWebData); 
        
        // Titles and links are read as two separate lists. Only the links feed the service call,
        // while the titles drive the matching below.
        XmlNodeList titles = doDoc.SelectNodes("/rss/channel/item/title");
        XmlNodeList links = doDoc.SelectNodes("/rss/channel/item/link");
          
        List<string> strtitlerefs = new List<string>();
        foreach(XmlNode x in  links)
        {
            // Keeps the text after the last slash, so a link ending in /movies/abc/123 yields 123.
            // A link with no slash is kept whole, because LastIndexOf returns -1 and the start
            // becomes 0.
            strtitlerefs.Add(x.InnerText.Substring(x.InnerText.LastIndexOf("/") + 1, x.InnerText.Length - (x.InnerText.LastIndexOf("/") + 1)));
        }
        
        MyNetFlix.info.mynetflix.MyNetFlix service = new MyNetFlix.info.mynetflix.MyNetFlix();
        string[] titlesrefs = strtitlerefs.ToArray();
        // The first column of the returned table is used as the title key. Columns 1 to 5 are read
        // below as title ref, year and three format flags, in that order.
        System.Data.DataSet ds = service.GetMovieList(titlesrefs);
        // Making column 0 the primary key is what lets Rows.Find search by title. Adding the key
        // throws if two rows share a title or a title is null.
        ds.Tables[0].Constraints.Add("pk_Movie_Title", ds.Tables[0].Columns[0], true);
        
        List<MovieInfo> lstMovies = new List<MovieInfo>();
        
        foreach(XmlNode x in titles)
		    {
	        try{
                MovieInfo info = new MovieInfo();   
    	        // The feed title has its first five characters dropped and its apostrophes removed
    	        // before the lookup, so "12345It's" searches for "Its". Find returns null when
    	        // nothing matches, and the next line then throws, which sends the item to the
    	        // catch.
    	        DataRow dr = ds.Tables[0].Rows.Find(x.InnerText.Substring(5,x.InnerText.Length - 5).Replace("'",""));
                info.Title = dr[0].ToString();
                info.TitleRef = dr[1].ToString();
                info.Year = int.Parse(dr[2].ToString());
                info.IsDVD = bool.Parse(dr[3].ToString());
                info.IsBluRay= bool.Parse(dr[4].ToString());
                info.IsInstant= bool.Parse(dr[5].ToString());
                // CoverId is the ref's last path segment, cut the same way as the link refs above,
                // and it doubles as MovieId.
                info.CoverId = info.TitleRef.Substring(info.TitleRef.LastIndexOf("/")+1,info.TitleRef.Length - (info.TitleRef.LastIndexOf("/")+1));
                info.MovieId = info.CoverId;
                lstMovies.Add(info);
              }
              catch(Exception ex){ Log.Error("MyNetFlix: GetTop: Error matching feed title " + x.InnerText + " : " + ex.Message); }
               
		    }     
        return lstMovies;      
      }
       
        
      private void GetWebPage(string url, out string HTMLDownload)
      {
	    // init
		HTMLDownload = string.Empty;
		
		// Get Web page using WebClient
		WebClient webClient = new WebClient();
		{
			// referer header is sent with the request
			webClient.Headers.Add("referer", "http://movies.yahoo.com/");

			// Any download error is logged and swallowed, so callers see only an empty result.
			try
			{
				// URLs may contain unicode escape characters
				// use UTF8 decoding
				Byte[] PageContent = webClient.DownloadData(url);
				HTMLDownload = Encoding.UTF8.GetString(PageContent);
			}
			catch(Exception ex)
			{
				Log.Info("MyNetFlix: GetWebPage: URL request exception {0}", ex.Message);
			}
			finally
			{
				webClient.Dispose();
			}
		}

		// A failed request and an empty page look the same here, and both log "returned nothing".
		if (HTMLDownload == "")
			Log.Debug("MyNetFlix: GetWebPage: URL returned nothing: {0}", url);
		else
			Log.Debug("MyNetFlix: GetWebPage: URL request successful: {0}", url);
	}

    }
  }
