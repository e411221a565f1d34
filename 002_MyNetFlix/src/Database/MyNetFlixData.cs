using System;
using System.Collections.Generic;
using System.IO;
using Mono.Data.Sqlite;
using MediaPortal.Configuration;

namespace MyNetFlix.Database
{
    /// <summary>
    /// The plug-in's SQLite database in the host's database folder: trailers by title and the
    /// titles watched. A missing file is created with the schema that ships with the plug-in.
    /// </summary>
    public class MyNetFlixData : IDisposable
    {
        readonly SqliteConnection connection;

        public MyNetFlixData()
        {
            string folder = Config.GetFolder(Config.Dir.Database), file = Path.Combine(folder, "MyNetFlix.db3");
            bool exists = File.Exists(file);
            Directory.CreateDirectory(folder);
            connection = new SqliteConnection("Data Source=" + file);
            connection.Open();
            if (!exists)
                using (var command = new SqliteCommand(File.ReadAllText(Path.Combine(Path.GetDirectoryName(typeof(MyNetFlixData).Assembly.Location), "MyNetFlix.sql")), connection))
                    command.ExecuteNonQuery();
        }

        /// <summary>
        /// The trailer address stored for the title, or "".
        /// </summary>
        public string GetTrailer(string title)
        {
            using (var command = new SqliteCommand("SELECT url FROM trailers WHERE title = @title", connection))
            {
                command.Parameters.AddWithValue("@title", title);
                return command.ExecuteScalar() as string ?? "";
            }
        }

        /// <summary>
        /// The title refs of the titles watched.
        /// </summary>
        public List<string> GetWatchedMovies()
        {
            var refs = new List<string>();
            using (var command = new SqliteCommand("SELECT titleRef FROM watched", connection))
            using (SqliteDataReader reader = command.ExecuteReader())
                while (reader.Read())
                    refs.Add(reader.GetString(0));
            return refs;
        }

        public void Dispose()
        {
            connection.Dispose();
        }
    }
}
