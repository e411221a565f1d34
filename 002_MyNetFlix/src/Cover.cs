/*
 * Downloads artwork for one title and caches each image as a JPEG under the MediaPortal thumbs
 * folder. It fetches up to three images: a backdrop found by searching a movie database by title
 * and release year, a large box shot built from the cover id, and the cover at the supplied url,
 * used only when no cover file exists yet. Each download is skipped when its target file is
 * already present, so repeated calls fetch only what is missing. getCover runs the download on a
 * new thread, and destroyCovers clears cached files. ExecuteFilter separately rounds an image's
 * corners by painting them with BackGroundColor, which getImageFromUrl sets to opaque white.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Design;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Drawing.Configuration;
using System.Drawing.Printing;
using MediaPortal.Player;
using MediaPortal.Configuration;
using MediaPortal.GUI.Library;
using MediaPortal.Playlists;
using MediaPortal.Util;
using MediaPortal.Database;
using MediaPortal.Dialogs;
using MediaPortal.Video.Database;
using System.Net;
using System.Net.Cache;

namespace MyNetFlix
{
    internal class Cover
    {
        /// <summary>
        /// ExecuteFilter uses this value as the full width of each corner arc, so 50 gives corners
        /// with a 25-pixel radius.
        /// </summary>
        private float _cornerRadius = 50.0f;
        /// <summary>
        /// Each getCover call replaces this with its own new thread, so it refers only to the most
        /// recent download.
        /// </summary>
        public Thread startThread;

        public static string ROTATE_DEGREES_TOKEN = "radius";

        /// <summary>
        /// Starts fully transparent; getImageFromUrl overwrites it with opaque white before it
        /// downloads anything.
        /// </summary>
        private Color _backColor = Color.FromArgb(0, 0, 0, 0); //sets ARGB color

        public Color BackGroundColor
        {
            get { return _backColor; }
            set { _backColor = value; }
        }

        /// <summary>
        /// Returns at once; the bool from getImageFromUrl is discarded, so callers can only tell
        /// success by checking for the cached files.
        /// </summary>
        public void getCover(string url, string coverId, bool tiny, string title, int year)
        {
            startThread = new Thread(delegate()
                {
                    getImageFromUrl(url, coverId, tiny, title, year);

                });
            startThread.Start();
        }

        /// <summary>
        /// GetFiles is not recursive, so only files directly in this folder are deleted and the
        /// Covers and BackDrops subfolders are left alone; a missing folder makes GetFiles throw.
        /// </summary>
        public void destroyCovers()
        {
            DirectoryInfo di = new DirectoryInfo(@"C:\\ProgramData\\Team MediaPortal\\MediaPortal\\thumbs\\MyNetFlix\\");
            FileInfo[] fi = di.GetFiles();
            foreach (FileInfo fj in fi)
                fj.Delete();
        }

        /// <summary>
        /// Backdrop errors are logged and large-cover errors are swallowed, so only the final url
        /// download can make this return false. Returns true when that download succeeds or is
        /// skipped. Any WebException, bad URL or non-image response gives false, and other
        /// exception types propagate to the caller.
        /// </summary>
        public bool getImageFromUrl(string url, string coverId, bool tiny, string title, int year)
        {
            Image img = null;
            Image img1 = null;
            Image img2 = null;
            // Counts finished downloads; the WebException handler compares it with maxattempt, but
            // every branch there ends in false.
            int attempt = 0;
            int maxattempt = 2;
            string file, filel,filebd;
            string bdurl = "";

            // Cache names come from coverId: for id 123 they are 123.jpg (small cover), 123L.jpg
            // (large cover) and BackDrops\123BD.jpg.
            file = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + coverId + ".jpg";

            filel = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers\" + coverId + "L.jpg";
            filebd = Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\BackDrops\" + coverId + "BD.jpg";
            _backColor = Color.FromArgb(255, 255, 255, 255);


            try
            {
                if (!File.Exists(filebd))
                {
                    try //Get Backdrop image
                    {
                        int i = 0;
                        string movieyear = "";
                        // Up to three searches, each with a looser title: first the full title,
                        // then the text before the first colon, then that text with every digit
                        // removed. For example "Film 2: Part" becomes "Film 2" and then "Film ".
                        // The trimmed title persists, so the error log also shows it.
                        for (; i < 3; i++)
                        {
                            XmlDocument xmlDocBD = new XmlDocument();
                            if (i == 1 && title.Contains(":"))
                                title = title.Substring(0, title.IndexOf(":"));
                            if (i == 2)
                                title = Regex.Replace(title, @"\d", "");
                            // Any load, lookup or parse error in a pass falls into the empty catch
                            // below, and the loop continues with the next title form.
                            try
                            {
                                xmlDocBD.Load("http://api.themoviedb.org/2.1/Movie.search/en/xml/YOUR_TMDB_API_KEY/" + title);
                                XmlNodeList nodesBD = xmlDocBD.DocumentElement.SelectNodes("//movie");
                                foreach (XmlNode nodeBD in nodesBD)
                                {
                                    // The service returns a movie node with this text when the
                                    // search has no results.
                                    if (nodeBD.InnerXml != "Nothing found.")
                                    {
                                        XmlNodeList nodesBDYear = nodeBD.SelectNodes("released");
                                        movieyear = nodesBDYear.Count > 0 ? nodesBDYear[0].InnerXml : "";
                                        // The year match compares the first four characters of
                                        // "released" with the requested year; a year of 0 or a
                                        // missing release date never matches, so no backdrop is
                                        // found.
                                        if (year > 0 && movieyear != "" && year == int.Parse(movieyear.Substring(0, 4)))
                                        {
                                            XmlNodeList bdNodes = nodeBD.SelectNodes("images");
                                            foreach (XmlNode bdNode in bdNodes)
                                            {
                                                foreach (XmlNode bdNode2 in bdNode.ChildNodes)
                                                {
                                                    // Only an image whose type is "backdrop" and whose
                                                    // size is "poster" is accepted; the first match
                                                    // wins.
                                                    if (bdNode2.Attributes["type"].Value == "backdrop" && bdNode2.Attributes["size"].Value == "poster")
                                                    {
                                                        bdurl = bdNode2.Attributes["url"].Value;
                                                        // Setting i to 5 ends the outer for loop, because i
                                                        // < 3 fails. The check i > 4 below also stops the
                                                        // scan of further movie nodes, since this break only
                                                        // leaves the child loop.
                                                        i = 5;
                                                        break;
                                                    }
                                                }
                                            }
                                            if (i > 4)
                                                break;
                                        }
                                    }
                                }
                            }
                            catch
                            {
                            }
                        }
                        // Stays empty when no pass found a year match, so no backdrop request is
                        // made; a failed download is caught and logged below.
                        if (bdurl != "")
                        {
                            HttpWebRequest httpReqBD = (HttpWebRequest)WebRequest.Create(bdurl);
                            httpReqBD.UserAgent = "Mozilla/5.0 (Windows; U; MSIE 7.0; Windows NT 6.0; en-US)";
                            using (HttpWebResponse httpResBD = (HttpWebResponse)httpReqBD.GetResponse())
                            {
                                img2 = System.Drawing.Image.FromStream(httpResBD.GetResponseStream());
                                // File.Create needs an existing directory, so the folder is
                                // created on first use.
                                if (!Directory.Exists(Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\BackDrops"))
                                {
                                    Directory.CreateDirectory(Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\BackDrops");
                                }
                                using (FileStream saved = File.Create(filebd)) img2.Save(saved, System.Drawing.Imaging.ImageFormat.Jpeg);
                                img2.Dispose();
                            }
                        }
                    } //End of Backdrop
                    catch (Exception bde)
                    {
                        MediaPortal.GUI.Library.Log.Error("Cover: getImageFromURL: Failed retrieving backdrop. " + title + " : " + bde.Message);
                    }
                }
                // Large box shot, requested only by coverId and independent of url. Any failure
                // here, including a 404, is swallowed so the code can fall back to url.
                try
                {
                    if (!File.Exists(filel))
                    {
                        string bigurl = @"http://cdn-3.nflximg.com/us/boxshots/ghd/" + coverId + ".jpg";
                        HttpWebRequest bigreq = (HttpWebRequest)WebRequest.Create(bigurl);
                        // ReadWriteTimeout limits each read of the response stream to 200 ms. It
                        // does not bound the connection made by GetResponse.
                        bigreq.ReadWriteTimeout = 200;
                        bigreq.UserAgent = "Mozilla/5.0 (Windows; U; MSIE 7.0; Windows NT 6.0; en-US)";
                        using (HttpWebResponse bigres = (HttpWebResponse)bigreq.GetResponse())
                        {
                            img = System.Drawing.Image.FromStream(bigres.GetResponseStream());

                            if (!Directory.Exists(Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers"))
                            {
                                Directory.CreateDirectory(Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers");
                            }
                            // Rechecked because the file may have appeared during the download,
                            // for example from another getCover call with the same id.
                            if (!File.Exists(filel))
                            {
                                using (FileStream saved = File.Create(filel)) img.Save(saved, System.Drawing.Imaging.ImageFormat.Jpeg);
                            }
                            img.Dispose();
                        }
                        attempt++;
                    }
                }
                catch
                {
                }
                // The supplied url is fetched only when neither cover file exists, so a successful
                // large download makes this step unnecessary.
                if (!File.Exists(file) && !File.Exists(filel))
                {
                    HttpWebRequest httpReq = (HttpWebRequest)WebRequest.Create(url);
                    httpReq.ReadWriteTimeout = 200;

                    httpReq.UserAgent = "Mozilla/5.0 (Windows; U; MSIE 7.0; Windows NT 6.0; en-US)";

                    using (HttpWebResponse httpRes = (HttpWebResponse)httpReq.GetResponse())
                    {
                        img1 = System.Drawing.Image.FromStream(httpRes.GetResponseStream());
                        if (!Directory.Exists(Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers"))
                        {
                            Directory.CreateDirectory(Config.GetFolder(Config.Dir.Thumbs) + @"\MyNetFlix\Covers");
                        }

                        if (!File.Exists(file))
                        {
                            using (FileStream saved = File.Create(file)) img1.Save(saved, System.Drawing.Imaging.ImageFormat.Jpeg);
                        }
                        img1.Dispose();
                    }
                    attempt++;
                }
                return true;
            }
            catch (System.Net.WebException we)
            {
                // The 404 case is detected from the message text, not from the response status.
                if (we.Message.Contains("404"))
                {
                    MediaPortal.GUI.Library.Log.Error("Cover: getImageFromURL: Failed retrieving artwork from " + url + ". File does not exist. (404)");
                    return false;
                }
                else if (attempt == maxattempt)
                    return false;
            }
            catch (UriFormatException)
            {
                MediaPortal.GUI.Library.Log.Error("Cover: getImageFromURL: Bad URL format, failed loading image: " + url);
                return false;
            }
            catch (ArgumentException)
            {
                MediaPortal.GUI.Library.Log.Error("Cover: getImageFromURL: URL does not point to an image: " + url);
                return false;
            }
            // Reached after a WebException that is not a 404.
            return false;
        }

        /// <summary>
        /// Returns a new bitmap the same size as the input; the input image is neither changed nor
        /// disposed, and the caller owns the result.
        /// </summary>
        public Image ExecuteFilter(Image inputImage)
        {
            Bitmap bitmap = new Bitmap(inputImage.Width, inputImage.Height);
            Graphics gfxBitmap = Graphics.FromImage(bitmap);
            gfxBitmap.DrawImage(inputImage, 0, 0, bitmap.Width, bitmap.Height);

            Brush backgroundBrush = new SolidBrush(this.BackGroundColor);

            //Top Left
            GraphicsPath path = new GraphicsPath();
            // The corner value is used directly as the arc's bounding-box size, so each arc spans
            // cornerDiameter and curves with half that radius.
            float cornerDiameter = _cornerRadius;
            // Each corner path runs from the corner point along both edges and around the quarter
            // arc. FillPath closes the figure, painting only the area outside the curve, for
            // example a 25x25 square minus a quarter circle.
            path.AddLine(0, 0, cornerDiameter / 2, 0);
            path.AddLine(0, 0, 0, cornerDiameter / 2);
            path.AddArc(0, 0, cornerDiameter, cornerDiameter, 180, 90);
            gfxBitmap.FillPath(backgroundBrush, path);
            path.Dispose();

            //Top Right
            path = new GraphicsPath();
            path.AddLine(inputImage.Width - cornerDiameter / 2, 0, inputImage.Width, 0);
            path.AddLine(inputImage.Width, 0, inputImage.Width, cornerDiameter / 2);
            path.AddArc(inputImage.Width - cornerDiameter, 0, cornerDiameter, cornerDiameter, 270, 90);
            gfxBitmap.FillPath(backgroundBrush, path);
            path.Dispose();

            //Bottom Left
            path = new GraphicsPath();
            path.AddLine(0, inputImage.Height - cornerDiameter / 2, 0, inputImage.Height);
            path.AddLine(0, inputImage.Height, cornerDiameter / 2, inputImage.Height);
            path.AddArc(0, inputImage.Height - cornerDiameter, cornerDiameter, cornerDiameter, 90, 90);
            gfxBitmap.FillPath(backgroundBrush, path);
            path.Dispose();

            //Bottom Right
            path = new GraphicsPath();
            path.AddLine(inputImage.Width - cornerDiameter / 2, inputImage.Height, inputImage.Width, inputImage.Height);
            path.AddLine(inputImage.Width, inputImage.Height - cornerDiameter / 2, inputImage.Width, inputImage.Height);
            path.AddArc(inputImage.Width - cornerDiameter, inputImage.Height - cornerDiameter, cornerDiameter, cornerDiameter, 0, 90);
            gfxBitmap.FillPath(backgroundBrush, path);
            path.Dispose();
            // The brush and Graphics are released here; the returned bitmap stays open for the
            // caller.
            backgroundBrush.Dispose();
            gfxBitmap.Dispose();

            return bitmap;
        }
    }
}
