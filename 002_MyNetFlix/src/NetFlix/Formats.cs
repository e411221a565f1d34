/*
 * Builds one MovieInfo per disc-queue item on a background thread, setting its DVD, Blu-ray and
 * instant flags from the text fetched through the item's formats link. Callers start the work with
 * getFormats, poll Finished, then read MovieFormats.
 */
using System;
using MediaPortal.GUI.Library;

using System.Collections;
using System.Threading;

namespace MyNetFlix.NetFlix
{
  class Formats
  {
    #region variables

    private bool bFinished = false;
    private ArrayList movieFormats = new ArrayList();
    private Thread startThread;
    
    #endregion

    #region Public Methods

    public ArrayList MovieFormats
    {
      get { return movieFormats; }
    }

    public bool Finished
    {
      get { return bFinished; }
    }

    public void getFormats()
    {
      // getFormats returns at once; the list fills while the thread walks the queue.
      ThreadStart ts = new ThreadStart(() => getFormatsForQueue());
      startThread = new Thread(ts);
      startThread.Start();
    }

    #endregion

    #region Private Methods

    private void getFormatsForQueue()
    {
      try
      {
        // Connect to Netflix
        NetFlixQueue nfQueue = new NetFlixQueue();

        MovieInfo movieFormat;

        foreach (WrapNetflix.QueueItem item in nfQueue.GetDiscQueue())
        {
          string movieFormatString;

          // Every item gets an entry even when its fetch fails, so entries follow queue order.
          movieFormat = new MovieInfo();

          // Get Format information
          try
          {
            movieFormatString = item.FormatsLink.Fetch();

            // An empty reply leaves the MovieInfo flags untouched.
            if (movieFormatString != "")
            {
              movieFormat.IsDVD = movieFormatString.Contains("DVD");
              movieFormat.IsBluRay = movieFormatString.Contains("Blu-ray");
              // These checks are case-sensitive, so "Instant" would not match.
              movieFormat.IsInstant = movieFormatString.Contains("instant");
            }
          }
          catch(Exception ex)
          {
            Log.Error("Formats:GetFormatsForQueue: Error getting format data : " + ex.Message);
          }
          
          // Add the movie
          movieFormats.Add(movieFormat);
          
          // Be friendly to all
          Thread.Sleep(250);
        }
      }
      catch (Exception ex)
      {
        Log.Error("Formats:GetFormatsForQueue: Error getting Formats: " + ex.Message);
      }

      // Reached after success or an outer failure, so Finished can be true with a partial list.
      bFinished = true;
    }
    #endregion
  }
}
