using MyNetFlix.Common;
using WrapNetflix;

namespace MyNetFlix.NetFlix
{
    /// <summary>
    /// The plug-in's link to Netflix: the connection built from its consumer key and secret, and
    /// the user of the AccessToken stored after sign-in.
    /// </summary>
    public class NetFlixQueue
    {
        readonly NetflixConnection con = new NetflixConnection(Settings.ConsumerKey, Settings.ConsumerSecret);
        User user;

        public NetflixConnection Con
        {
            get { return con; }
        }

        public User User
        {
            get { return user ?? (user = new User(Settings.Token, con)); }
        }

        public DiscQueue GetDiscQueue()
        {
            return User.DiscQueue;
        }
    }
}
