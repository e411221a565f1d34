using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using System.Xml.Linq;
using MediaPortal.Configuration;
using WrapNetflix;

namespace MyNetFlix.Common
{
    /// <summary>
    /// The plug-in's settings: the consumer key and secret and the web service's address from
    /// MyNetFlixSettings.xml beside the plug-in, and the AccessToken stored in the host's config
    /// folder after sign-in.
    /// </summary>
    public static class Settings
    {
        static readonly XElement file = XElement.Load(Path.Combine(Path.GetDirectoryName(typeof(Settings).Assembly.Location), "MyNetFlixSettings.xml"));

        static string TokenFile
        {
            get { return Path.Combine(Config.GetFolder(Config.Dir.Config), "MyNetFlix.token"); }
        }

        public static string ConsumerKey
        {
            get { return (string)file.Element("consumerKey"); }
        }

        public static string ConsumerSecret
        {
            get { return (string)file.Element("consumerSecret"); }
        }

        public static string ServiceUrl
        {
            get { return (string)file.Element("serviceUrl"); }
        }

        /// <summary>
        /// The stored AccessToken, or null before the first sign-in.
        /// </summary>
        public static AccessToken Token
        {
            get
            {
                if (!File.Exists(TokenFile)) return null;
                using (Stream stream = File.OpenRead(TokenFile))
                    return (AccessToken)new BinaryFormatter().Deserialize(stream);
            }
            set
            {
                Directory.CreateDirectory(Config.GetFolder(Config.Dir.Config));
                using (Stream stream = File.Create(TokenFile))
                    new BinaryFormatter().Serialize(stream, value);
            }
        }
    }
}
