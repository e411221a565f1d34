// Stand-in for every server that WrapNetflix and MyNetFlix call, none of which can be had here:
// api.netflix.com (the REST API and its OAuth 1.0 sign-in), rss.netflix.com (top lists), the
// plug-in's own SOAP web service (mynetflix.info), the box-art CDN and api.themoviedb.org's
// backdrop search. Clients reach it as an HTTP proxy (http_proxy=http://127.0.0.1:PORT), so their
// addresses stay as written, and it dispatches on host and path. Every answer is computed from
// catalog.xml and the request; the user's queues and ratings change in memory. The sign-in is a
// plain stand-in: a request token counts as approved without a login page.
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace NetflixService
{
    public class Server : IDisposable
    {
        const string Api = "http://api.netflix.com/";
        const string Soap = "http://mynetflix.info/";

        readonly HttpListener listener = new HttpListener();
        readonly string consumerKey, consumerSecret;
        readonly XElement data;
        readonly XElement user;
        readonly Dictionary<string, string> secrets = new Dictionary<string, string>();
        readonly HashSet<string> requestTokens = new HashSet<string>();
        readonly HashSet<string> accessTokens = new HashSet<string>();
        readonly byte[] jpeg;

        /// <summary>
        /// Serves at once on the port, or on a free loopback port when it is 0.
        /// </summary>
        public Server(string consumerKey, string consumerSecret, int port = 0)
        {
            this.consumerKey = consumerKey;
            this.consumerSecret = consumerSecret;
            data = XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "catalog.xml"));
            user = data.Element("user");
            using (var bitmap = new Bitmap(110, 150))
            using (var graphics = Graphics.FromImage(bitmap))
            using (var stream = new MemoryStream())
            {
                graphics.Clear(Color.White);
                bitmap.Save(stream, ImageFormat.Jpeg);
                jpeg = stream.ToArray();
            }
            if (port == 0)
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
            }
            Port = port;
            listener.Prefixes.Add("http://*:" + port + "/");
            listener.Start();
            listener.BeginGetContext(Accept, null);
        }

        void Accept(IAsyncResult result)
        {
            try
            {
                HttpListenerContext context = listener.EndGetContext(result);
                listener.BeginGetContext(Accept, null);
                Handle(context);
            }
            catch (Exception) { }
        }

        public int Port { get; private set; }

        public void Dispose()
        {
            listener.Close();
        }

        static void Main(string[] args)
        {
            if (args.Length < 3)
            {
                Console.Error.WriteLine("usage: NetflixService.exe PORT CONSUMER_KEY CONSUMER_SECRET");
                Environment.Exit(2);
            }
            new Server(args[1], args[2], int.Parse(args[0]));
            Console.WriteLine("Stand-in server listening on port " + args[0]);
            Thread.Sleep(Timeout.Infinite);
        }

        class Refused : Exception
        {
            public readonly int Status;
            public Refused(int status, string message) : base(message) { Status = status; }
        }

        void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            // A proxied request names its whole address; the listener's Url carries its own port.
            Uri url = request.RawUrl.StartsWith("http://") ? new Uri(request.RawUrl) : request.Url;
            string text = null, type = "text/xml; charset=utf-8";
            byte[] body = null;
            int status = 200;
            try
            {
                string posted = new StreamReader(request.InputStream).ReadToEnd();
                lock (data)
                {
                    if (url.AbsolutePath.EndsWith(".jpg"))
                    {
                        // Every .jpg request gets this same blank white 110×150 image, whatever
                        // its host or path. A real image server returns the picture that was asked
                        // for.
                        body = jpeg;
                        type = "image/jpeg";
                    }
                    else if (url.Host == "api.netflix.com")
                        text = Netflix(request.HttpMethod, url, Query(url.Query), ref status, ref type);
                    else if (url.Host == "rss.netflix.com")
                        text = Rss(url);
                    else if (url.Host == "api.themoviedb.org")
                        text = MovieSearch(url);
                    else if (url.Host == "mynetflix.info")
                        text = SoapCall(XElement.Parse(posted));
                    else
                        throw new Refused(404, "No server for " + url.Host);
                }
            }
            catch (Refused r)
            {
                status = r.Status;
                text = Status(r.Status, r.Message).ToString();
            }
            catch (Exception e)
            {
                status = 500;
                text = Status(500, e.Message).ToString();
            }
            try
            {
                body = body ?? Encoding.UTF8.GetBytes(text);
                context.Response.StatusCode = status;
                context.Response.ContentType = type;
                context.Response.ContentLength64 = body.Length;
                context.Response.OutputStream.Write(body, 0, body.Length);
                context.Response.Close();
            }
            catch (Exception) { }
        }

        static XElement Status(int code, string message)
        {
            return new XElement("status", new XElement("status_code", code), new XElement("message", message));
        }

        static List<KeyValuePair<string, string>> Query(string text)
        {
            var pairs = new List<KeyValuePair<string, string>>();
            foreach (string pair in text.TrimStart('?').Split('&'))
            {
                if (pair == "") continue;
                string[] parts = pair.Split(new[] { '=' }, 2);
                pairs.Add(new KeyValuePair<string, string>(Uri.UnescapeDataString(parts[0]), parts.Length > 1 ? Uri.UnescapeDataString(parts[1].Replace("+", " ")) : ""));
            }
            return pairs;
        }

        static string Get(List<KeyValuePair<string, string>> query, string name)
        {
            return query.Where(p => p.Key == name).Select(p => p.Value).FirstOrDefault();
        }

        static string Encode(string value)
        {
            var result = new StringBuilder();
            foreach (byte b in Encoding.UTF8.GetBytes(value))
            {
                if ((b >= 'A' && b <= 'Z') || (b >= 'a' && b <= 'z') || (b >= '0' && b <= '9') || "-._~".IndexOf((char)b) >= 0)
                    result.Append((char)b);
                else
                    result.Append('%').Append(b.ToString("X2"));
            }
            return result.ToString();
        }

        static string NewToken()
        {
            return Guid.NewGuid().ToString("N").Substring(0, 16);
        }

        /// <summary>
        /// Checks the OAuth 1.0 HMAC-SHA1 signature and returns the call's token, or null.
        /// </summary>
        string Verify(string method, Uri url, List<KeyValuePair<string, string>> query)
        {
            // Only query-string parameters are read here. OAuth 1.0 also lets a client send its
            // oauth_ parameters in an Authorization header or a form body, which this stub
            // ignores. No nonce or timestamp is checked either, so a repeated request passes,
            // while OAuth 1.0 has the server reject a reused nonce, timestamp and token.
            string token = Get(query, "oauth_token"), tokenSecret = "";
            if (Get(query, "oauth_consumer_key") != consumerKey)
                throw new Refused(401, "Invalid Consumer Key");
            if (token != null && !secrets.TryGetValue(token, out tokenSecret))
                throw new Refused(401, "Invalid Token");
            string terms = string.Join("&", query.Where(p => p.Key != "oauth_signature")
                .Select(p => new KeyValuePair<string, string>(Encode(p.Key), Encode(p.Value)))
                .OrderBy(p => p.Key, StringComparer.Ordinal).ThenBy(p => p.Value, StringComparer.Ordinal)
                .Select(p => p.Key + "=" + p.Value));
            string signatureBase = method + "&" + Encode(url.GetLeftPart(UriPartial.Path)) + "&" + Encode(terms);
            using (var hmac = new HMACSHA1(Encoding.ASCII.GetBytes(Encode(consumerSecret) + "&" + Encode(tokenSecret))))
            {
                if (Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(signatureBase))) != Get(query, "oauth_signature"))
                    throw new Refused(401, "Invalid Signature");
            }
            return token;
        }

        string Netflix(string method, Uri url, List<KeyValuePair<string, string>> query, ref int status, ref string type)
        {
            string[] path = url.AbsolutePath.Trim('/').Split('/');
            string token = Verify(method, url, query);
            if (path[0] == "oauth")
            {
                type = "text/plain";
                string newToken = NewToken(), newSecret = NewToken();
                secrets[newToken] = newSecret;
                if (path[1] == "request_token")
                {
                    requestTokens.Add(newToken);
                    return "oauth_token=" + newToken + "&oauth_token_secret=" + newSecret + "&application_name=MyNetFlix";
                }
                if (token == null || !requestTokens.Remove(token))
                    throw new Refused(401, "Invalid Request Token");
                accessTokens.Add(newToken);
                return "oauth_token=" + newToken + "&oauth_token_secret=" + newSecret + "&user_id=" + (string)user.Attribute("id");
            }
            if (path[0] == "catalog")
                return Catalog(path, query).ToString();
            if (token == null || !accessTokens.Contains(token))
                throw new Refused(401, "Access Token Required");
            if (path[0] == "Top25")
            {
                var top = Top(Get(query, "sgid")).Take(25).Select(t => Item("at_home_item", t, query));
                return new XElement("top25", top).ToString();
            }
            if (path[0] != "users" || path[1] != (string)user.Attribute("id"))
                throw new Refused(403, "Not this user's resource");
            string[] rest = path.Skip(2).ToArray();
            switch (rest.Length == 0 ? "" : rest[0])
            {
                case "":
                    return new XElement("user", new XElement("user_id", path[1]),
                        new XElement("first_name", (string)user.Attribute("first_name")),
                        new XElement("last_name", (string)user.Attribute("last_name")),
                        new XElement("preferred_formats", ((string)user.Attribute("formats")).Split(' ').Select(f => Category("title_formats", f)))).ToString();
                case "queues":
                    return Queue(method, rest, query, ref status).ToString();
                case "at_home":
                    return new XElement("at_home", Page(user.Elements("at_home"), query, 500).Select(e => Item("at_home_item", Title(e), query,
                        new XElement("id", Api + "users/" + path[1] + "/at_home/" + (string)e.Attribute("title")),
                        new XElement("shipped_date", Unix(e, "shipped"))))).ToString();
                case "rental_history":
                    return RentalHistory(rest.Length > 1 ? rest[1] : null, query).ToString();
                case "recommendations":
                    return new XElement("recommendations", Page(user.Elements("recommendation"), query).Select(e => Item("recommendation", Title(e), query,
                        new XElement("id", Ref(Title(e))), new XElement("predicted_rating", (string)e.Attribute("predicted"))))).ToString();
                case "ratings":
                    return Ratings(method, rest, query, ref status).ToString();
            }
            throw new Refused(404, "Resource Not Found");
        }

        XElement Catalog(string[] path, List<KeyValuePair<string, string>> query)
        {
            string term = (Get(query, "term") ?? "").ToLowerInvariant();
            if (path[1] == "people" && path.Length == 2)
                return new XElement("people", Page(data.Elements("person").Where(p => ((string)p.Attribute("name")).ToLowerInvariant().Contains(term)), query)
                    .Select(p => new XElement("person", new XElement("id", Api + "catalog/people/" + (string)p.Attribute("id")), new XElement("name", (string)p.Attribute("name")))));
            if (path[1] == "people")
            {
                XElement person = data.Elements("person").FirstOrDefault(p => (string)p.Attribute("id") == path[2]);
                if (person == null) throw new Refused(404, "Person Not Found");
                string id = Api + "catalog/people/" + path[2];
                return new XElement("person", new XElement("id", id), new XElement("name", (string)person.Attribute("name")),
                    new XElement("link", new XAttribute("href", id + "/filmography"), new XAttribute("rel", "http://schemas.netflix.com/catalog/titles.filmography"), new XAttribute("title", "filmography"),
                        Expands(query, "filmography") ? new XElement("filmography", ((string)person.Attribute("films")).Split(' ').Select(f => new XElement("filmography_item", new XAttribute("href", Ref(Title(f)))))) : null));
            }
            if (path.Length == 2)
                return new XElement("catalog_titles", Page(Titles().Where(t => ((string)t.Attribute("name")).ToLowerInvariant().Contains(term)), query).Select(t => Item("catalog_title", t, query)));
            XElement title = Title(path[3]);
            switch (path.Length > 4 ? path[4] : "")
            {
                case "":
                    return Item("catalog_title", title, query);
                case "format_availability":
                    return Formats(title);
                case "episodes":
                    return new XElement("catalog_titles", data.Elements("title").Where(t => (string)t.Attribute("parent") == path[3] && (string)t.Attribute("kind") == "programs").Select(t => Item("catalog_title", t, query)));
                case "similars":
                    return new XElement("similars", Page(((string)title.Attribute("similars") ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries), query).Select(s => Item("similars_item", Title(s), query)));
            }
            throw new Refused(404, "Resource Not Found");
        }

        XElement Queue(string method, string[] rest, List<KeyValuePair<string, string>> query, ref int status)
        {
            string name = rest[1];
            var entries = user.Elements(name).ToList();
            if (method == "POST")
            {
                string etag = Get(query, "etag");
                if (etag != null && etag != ETag(name))
                    throw new Refused(412, "Invalid ETag");
                XElement title = Title(Get(query, "title_ref"));
                string id = (string)title.Attribute("id");
                entries.Where(e => (string)e.Attribute("title") == id).Remove();
                entries = user.Elements(name).ToList();
                var entry = new XElement(name, new XAttribute("title", id), new XAttribute("added", 0));
                if (name == "disc")
                    entry.Add(new XAttribute("format", Get(query, "format") ?? (title.Attribute("dvd") != null ? "DVD" : "Blu-ray")));
                int position;
                if (int.TryParse(Get(query, "position"), out position) && position >= 1 && position <= entries.Count)
                    entries[position - 1].AddBeforeSelf(entry);
                else if (entries.Count > 0)
                    entries.Last().AddAfterSelf(entry);
                else
                    user.Add(entry);
                Changed(name);
                status = 201;
                return Status(201, "Created");
            }
            if (method == "DELETE")
            {
                var found = entries.Where(e => (string)e.Attribute("title") == rest.Last()).ToList();
                if (found.Count == 0) throw new Refused(404, "Title Not In Queue");
                found.Remove();
                Changed(name);
                return Status(200, "Success");
            }
            string part = rest.Length > 2 ? rest[2] : null;
            var items = entries.Select((e, i) => new { e, position = i + 1, available = Available(Title(e), (string)e.Attribute("format") ?? "instant") })
                .Where(x => part == null || (part == "available") == x.available);
            return new XElement("queue", new XElement("etag", ETag(name)), Page(items, query, 500).Select(x => Item("queue_item", Title(x.e), query,
                new XElement("id", Api + "users/" + (string)user.Attribute("id") + "/queues/" + name + (x.available ? "/available/" : "/saved/") + x.position + "/" + (string)x.e.Attribute("title")),
                new XElement("position", x.position),
                Category("queue_availability", x.available ? "available now" : "saved"),
                name == "disc" ? Category("title_formats", (string)x.e.Attribute("format")) : null,
                new XElement("updated", Unix(x.e, "added")))));
        }

        string ETag(string queue)
        {
            return (string)user.Attribute(queue + "_etag") ?? "1";
        }

        void Changed(string queue)
        {
            user.SetAttributeValue(queue + "_etag", int.Parse(ETag(queue)) + 1);
        }

        XElement RentalHistory(string kind, List<KeyValuePair<string, string>> query)
        {
            var entries = user.Elements("rental").Where(e => kind == null || e.Attribute(kind) != null);
            return new XElement("rental_history", Page(entries, query).Select(e => Item("rental_history_item", Title(e), query,
                new XElement("id", Api + "users/" + (string)user.Attribute("id") + "/rental_history/" + (kind ?? "all") + "/" + (string)e.Attribute("title")),
                e.Attribute("shipped") != null ? new XElement("shipped_date", Unix(e, "shipped")) : null,
                e.Attribute("returned") != null ? new XElement("returned_date", Unix(e, "returned")) : null,
                e.Attribute("watched") != null ? new object[] { new XElement("watched_date", Unix(e, "watched")), new XElement("viewed_time", (string)e.Attribute("viewed")) } : null,
                new XElement("updated", Unix(e, e.Attribute("returned") != null ? "returned" : e.Attribute("watched") != null ? "watched" : "shipped")))));
        }

        XElement Ratings(string method, string[] rest, List<KeyValuePair<string, string>> query, ref int status)
        {
            if (rest.Length == 4)
            {
                XElement rating = user.Elements("rating").FirstOrDefault(r => (string)r.Attribute("title") == rest[3]);
                if (rating == null || Get(query, "method") != "PUT") throw new Refused(404, "Rating Not Found");
                rating.SetAttributeValue("value", Get(query, "rating"));
                return Status(200, "Success");
            }
            if (method == "POST")
            {
                string id = (string)Title(Get(query, "title_ref")).Attribute("id");
                if (user.Elements("rating").Any(r => (string)r.Attribute("title") == id))
                    throw new Refused(422, "Title already rated");
                user.Add(new XElement("rating", new XAttribute("title", id), new XAttribute("value", Get(query, "rating"))));
                status = 201;
                return Status(201, "Created");
            }
            // A ratings address takes no expand term, so its items always hold their formats.
            query.Add(new KeyValuePair<string, string>("expand", "formats"));
            return new XElement("ratings", (Get(query, "title_refs") ?? "").Split(',').Where(r => Find(r) != null).Select(r => Item("ratings_item", Find(r), query,
                new XElement("id", Api + "users/" + (string)user.Attribute("id") + "/ratings/title/" + (string)Find(r).Attribute("id")),
                new XElement("predicted_rating", (string)user.Elements("recommendation").Where(e => (string)e.Attribute("title") == (string)Find(r).Attribute("id")).Select(e => e.Attribute("predicted")).FirstOrDefault() ?? (string)Find(r).Attribute("average")))));
        }

        /// <summary>
        /// A title in the API's shape: the head elements (or its id), then title, box art, links,
        /// year, categories, runtime, average and the user's rating.
        /// </summary>
        XElement Item(string name, XElement title, List<KeyValuePair<string, string>> query, params object[] head)
        {
            string id = (string)title.Attribute("id"), reference = Ref(title), kind = (string)title.Attribute("kind");
            var item = new XElement(name, head.Length == 0 ? new XElement("id", reference) : null, head,
                new XElement("title", new XAttribute("short", (string)title.Attribute("short")), new XAttribute("regular", (string)title.Attribute("name")),
                    kind == "programs" ? new XAttribute("episode_short", (string)title.Attribute("short")) : null),
                new XElement("box_art", new XAttribute("small", Box("tiny", id)), new XAttribute("medium", Box("small", id)), new XAttribute("large", Box("large", id))),
                Link(reference, "http://schemas.netflix.com/catalog/title", (string)title.Attribute("name")),
                Link(reference + "/format_availability", "http://schemas.netflix.com/catalog/titles/format_availability", "formats", Expands(query, "formats") ? Formats(title) : null),
                kind == "series" ? Link(reference + "/episodes", "http://schemas.netflix.com/catalog/titles.programs", "episodes") : null,
                title.Attribute("parent") != null ? Link(Ref(Title((string)title.Attribute("parent"))), "http://schemas.netflix.com/catalog/titles.series", (string)Title((string)title.Attribute("parent")).Attribute("name")) : null,
                title.Attribute("similars") != null ? Link(reference + "/similars", "http://schemas.netflix.com/catalog/titles.similars", "similars") : null,
                new XElement("release_year", (string)title.Attribute("year")),
                title.Attribute("mpaa") != null ? Category("mpaa_ratings", (string)title.Attribute("mpaa")) : null,
                title.Attribute("tv") != null ? Category("tv_ratings", (string)title.Attribute("tv")) : null,
                ((string)title.Attribute("genres")).Split(' ').Select(g => Category("genres", (string)data.Elements("genre").First(e => (string)e.Attribute("id") == g).Attribute("name"))),
                title.Attribute("runtime") != null ? new XElement("runtime", (string)title.Attribute("runtime")) : null,
                new XElement("average_rating", (string)title.Attribute("average")));
            XElement rating = user.Elements("rating").FirstOrDefault(r => (string)r.Attribute("title") == id);
            if (rating != null)
                item.Add(new XElement("user_rating", (string)rating.Attribute("value")));
            return item;
        }

        /// <summary>
        /// delivery_formats: one availability a format, with its dates as Unix times.
        /// </summary>
        XElement Formats(XElement title)
        {
            var formats = new XElement("delivery_formats");
            foreach (var format in new[] { new[] { "dvd", "DVD" }, new[] { "bluray", "Blu-ray" }, new[] { "instant", "instant" } })
            {
                string days = (string)title.Attribute(format[0]);
                if (days == null) continue;
                string[] range = days.Split('/');
                formats.Add(new XElement("availability", new XAttribute("available_from", Unix(range[0])),
                    range.Length > 1 ? new XAttribute("available_until", Unix(range[1])) : null,
                    Category("title_formats", format[1])));
            }
            return formats;
        }

        static XElement Link(string href, string rel, string title, object content = null)
        {
            return new XElement("link", new XAttribute("href", href), new XAttribute("rel", rel), new XAttribute("title", title), content);
        }

        static XElement Category(string scheme, string label)
        {
            return new XElement("category", new XAttribute("scheme", "http://api.netflix.com/categories/" + scheme), new XAttribute("label", label), new XAttribute("term", label), label);
        }

        static string Box(string size, string id)
        {
            return "http://cdn-3.nflximg.com/us/boxshots/" + size + "/" + id + ".jpg";
        }

        static bool Expands(List<KeyValuePair<string, string>> query, string what)
        {
            return (Get(query, "expand") ?? "").Split(',').Contains(what);
        }

        /// <summary>
        /// One page: from start_index, max_results items, but never more than limit; a negative
        /// max_results counts as none given.
        /// </summary>
        static IEnumerable<T> Page<T>(IEnumerable<T> items, List<KeyValuePair<string, string>> query, int limit = 5)
        {
            int start, max;
            return items.Skip(int.TryParse(Get(query, "start_index"), out start) ? start : 0).Take(Math.Min(limit, int.TryParse(Get(query, "max_results"), out max) && max >= 0 ? max : 25));
        }

        static DateTime Day(string days)
        {
            // Catalog days are offsets from today's UTC date, so every date and availability moves
            // with the day the server runs. For example, "-3" is three days before today, where a
            // real catalog gives fixed dates.
            return DateTime.UtcNow.Date.AddDays(int.Parse(days));
        }

        static long Unix(string days)
        {
            return (long)(Day(days) - new DateTime(1970, 1, 1)).TotalSeconds;
        }

        static long Unix(XElement entry, string attribute)
        {
            return Unix((string)entry.Attribute(attribute) ?? "0");
        }

        static string Ref(XElement title)
        {
            return Api + "catalog/titles/" + (string)title.Attribute("kind") + "/" + (string)title.Attribute("id");
        }

        IEnumerable<XElement> Titles()
        {
            return data.Elements("title").Where(t => (string)t.Attribute("kind") == "movies" || (string)t.Attribute("kind") == "series");
        }

        /// <summary>
        /// The title whose id is the reference's last segment, or null.
        /// </summary>
        XElement Find(string reference)
        {
            string id = reference.Substring(reference.LastIndexOf('/') + 1);
            return data.Elements("title").FirstOrDefault(t => (string)t.Attribute("id") == id);
        }

        XElement Title(string reference)
        {
            XElement title = Find(reference ?? "");
            if (title == null) throw new Refused(404, "Title Not Found");
            return title;
        }

        XElement Title(XElement entry)
        {
            return Title((string)entry.Attribute("title"));
        }

        /// <summary>
        /// A disc format is available from its day on; instant between its two days.
        /// </summary>
        static bool Available(XElement title, string format)
        {
            string days = (string)title.Attribute(format == "Blu-ray" ? "bluray" : format.ToLowerInvariant());
            if (days == null) return false;
            string[] range = days.Split('/');
            return Day(range[0]) <= DateTime.UtcNow && (range.Length == 1 || Day(range[1]) > DateTime.UtcNow);
        }

        /// <summary>
        /// Movies and series of the genre (all when it is null), best average first.
        /// </summary>
        IEnumerable<XElement> Top(string genre)
        {
            return Titles().Where(t => genre == null || ((string)t.Attribute("genres")).Split(' ').Contains(genre)).OrderByDescending(t => (decimal)t.Attribute("average"));
        }

        string Rss(Uri url)
        {
            var query = Query(url.Query);
            var items = Top(url.AbsolutePath == "/Top100RSS" ? null : Get(query, "gid")).Take(url.AbsolutePath == "/Top100RSS" ? 100 : 25)
                .Select((t, i) => new XElement("item",
                    new XElement("title", string.Format("#{0:00}: {1}", i + 1, (string)t.Attribute("name"))),
                    new XElement("link", "http://www.netflix.com/Movie/" + ((string)t.Attribute("name")).Replace(' ', '_') + "/" + (string)t.Attribute("id"))));
            return new XElement("rss", new XAttribute("version", "2.0"), new XElement("channel", new XElement("title", "Netflix Top Picks"), new XElement("link", "http://www.netflix.com"), items)).ToString();
        }

        string MovieSearch(Uri url)
        {
            string term = Uri.UnescapeDataString(url.Segments.Last()).ToLowerInvariant();
            var movies = Titles().Where(t => ((string)t.Attribute("name")).ToLowerInvariant().Contains(term)).Select(t => new XElement("movie",
                new XElement("name", (string)t.Attribute("name")),
                new XElement("released", (string)t.Attribute("year") + "-01-01"),
                new XElement("images",
                    new XElement("image", new XAttribute("type", "poster"), new XAttribute("size", "original"), new XAttribute("url", "http://images.themoviedb.org/posters/" + (string)t.Attribute("id") + "/original.jpg")),
                    new XElement("image", new XAttribute("type", "backdrop"), new XAttribute("size", "poster"), new XAttribute("url", "http://images.themoviedb.org/backdrops/" + (string)t.Attribute("id") + "/poster.jpg"))))).ToList();
            return new XElement("OpenSearchDescription", new XElement("movies", movies.Count > 0 ? (object)movies : new XElement("movie", "Nothing found."))).ToString();
        }

        /// <summary>
        /// The plug-in's web service (document/literal): each method answers a DataSet.
        /// </summary>
        string SoapCall(XElement envelope)
        {
            XElement call = envelope.Descendants().First(e => e.Parent.Name.LocalName == "Body");
            string[] arguments = call.Descendants().Where(e => !e.HasElements).Select(e => e.Value).ToArray();
            var table = new DataTable("Movies");
            var set = new DataSet("Movies");
            set.Tables.Add(table);
            if (call.Name.LocalName == "GetMovieList")
            {
                foreach (string column in new[] { "title", "titleRef", "year", "isDVD", "isBluray", "isInstant" })
                    table.Columns.Add(column);
                foreach (XElement t in arguments.Select(Find).Where(t => t != null))
                    table.Rows.Add(((string)t.Attribute("name")).Replace("'", ""), Ref(t), (string)t.Attribute("year"), t.Attribute("dvd") != null, t.Attribute("bluray") != null, t.Attribute("instant") != null);
            }
            else
            {
                IEnumerable<XElement> titles;
                switch (call.Name.LocalName)
                {
                    case "GetArrayFormats": titles = arguments.Select(Find).Where(t => t != null); break;
                    case "GetNewDVD": titles = Titles().Where(t => (int?)t.Attribute("dvd") <= 0 && (int?)t.Attribute("dvd") > -60); break;
                    case "GetUpcomingDVD": titles = Titles().Where(t => (int?)t.Attribute("dvd") > 0); break;
                    default: throw new Refused(500, "Unknown method " + call.Name.LocalName);
                }
                foreach (string column in new[] { "movieId", "parentId", "title", "isDVD", "isBluray", "isInstant", "instantAvailableFrom", "instantAvailableTo", "dvdAvailable", "blurayAvailable", "releaseYear" })
                    table.Columns.Add(column);
                foreach (XElement t in titles)
                {
                    string[] instant = ((string)t.Attribute("instant") ?? "").Split('/');
                    Func<string, string> date = days => days == null || days == "" ? "" : Day(days).ToString("yyyy-MM-dd");
                    table.Rows.Add(Ref(t), (string)t.Attribute("parent") ?? "", (string)t.Attribute("name"), t.Attribute("dvd") != null, t.Attribute("bluray") != null, t.Attribute("instant") != null,
                        date(instant[0]), date(instant.Length > 1 ? instant[1] : null), date((string)t.Attribute("dvd")), date((string)t.Attribute("bluray")), (string)t.Attribute("year"));
                }
            }
            var text = new StringBuilder();
            using (XmlWriter writer = XmlWriter.Create(text, new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                writer.WriteStartElement("soap", "Envelope", "http://schemas.xmlsoap.org/soap/envelope/");
                writer.WriteStartElement("soap", "Body", "http://schemas.xmlsoap.org/soap/envelope/");
                writer.WriteStartElement(call.Name.LocalName + "Response", Soap);
                writer.WriteStartElement(call.Name.LocalName + "Result", Soap);
                ((IXmlSerializable)set).WriteXml(writer);
                writer.WriteEndDocument();
            }
            return text.ToString();
        }
    }
}
