/*
 * Holds one title's metadata as a plain mutable record. Each public property reads and writes its
 * own protected field directly, with no checks or side effects. Callers fill it one property at a
 * time, and subclasses can reach the fields themselves.
 */
using System;
using MediaPortal.GUI.Library;

namespace MyNetFlix
{
    /// <summary>
    /// Defines a Movie
	/// </summary>
	public class MovieInfo
	{
        /// <summary>
        /// Strings without an initializer, such as this one, _title and _description, start null.
        /// Callers reading Id, Title, Description and similar properties must handle null.
        /// </summary>
        protected string _id;
        protected string _episodesLink;
        protected string _movieId;
        protected string _parentId;
        /// <summary>
        /// Starts as an empty string rather than null, as do _backdrop, _rating, _movieRating,
        /// _trailer and _availability. These getters return "" when nothing was set.
        /// </summary>
        protected string _coverId = "";
        protected string _backdrop = "";
        protected string _title;
        protected string _description;
        /// <summary>
        /// Zero until set, like _position and _buttonIndex, so a stored 0 looks the same as a value
        /// that was never assigned.
        /// </summary>
        protected int _year;
        protected int _position;
        /// <summary>
        /// The three format flags start false and are set independently, so a title can be DVD,
        /// Blu-ray and instant all at once, or none of them.
        /// </summary>
        protected bool _isdvd;
        protected bool _isbluray;
        protected bool _isinstant;
        protected int _buttonIndex;
        protected string _rating = "";
        protected string _movieRating = "";
        /// <summary>
        /// Nothing keeps IsSeries, IsEpisode and HasEpisodes consistent with each other or with
        /// ParentId. A record can be marked as both series and episode.
        /// </summary>
        protected bool _isSeries;
        protected bool _isEpisode;
        protected bool _hasEpisodes;
        protected string _type;
        protected string _runtime;
        protected string _titleRef;
        protected string _screenFormat;
        protected bool _showParent;
        /// <summary>
        /// All four DateTime fields hold DateTime.MinValue until assigned. Code comparing them
        /// should treat that as "not set".
        /// </summary>
        protected DateTime _availableFrom;
        protected DateTime _availableTo;
        protected DateTime _dvdAvailable;
        protected DateTime _blurayAvailable;
        protected string _trailer = "";
        protected string _availability = "";

		/// <summary>
		/// Setters store whatever they are given, including null or empty strings, with no trimming
		/// or checking.
		/// </summary>
		public string Id 
		{ 
			get { return _id; }
			set { _id = value; }
		}
		public string EpisodesLink 
		{ 
			get { return _episodesLink; }
			set { _episodesLink = value; }
		}
		public string MovieId 
		{ 
			get { return _movieId; }
			set { _movieId = value; }
		}
        public string ParentId
        {
            get { return _parentId; }
            set { _parentId = value; }
        }
        public string CoverId
        {
            get { return _coverId; }
            set { _coverId = value; }
        }
		/// <summary>
		/// The property name is cased differently from its backing field _backdrop. Both refer to
		/// the same value.
		/// </summary>
		public string BackDrop 
		{ 
			get { return _backdrop; }
			set { _backdrop = value; }
		}
		public string Title 
		{ 
			get { return _title; }
			set { _title = value; }
		}
		public string Description 
		{ 
			get { return _description; }
			set { _description = value; }
		}
		/// <summary>
		/// No range check, so negative or zero years are stored as given.
		/// </summary>
		public int Year 
		{ 
			get { return _year; }
			set { _year = value; }
		}
		public int Position 
		{ 
			get { return _position; }
			set { _position = value; }
		}
		public bool IsDVD 
		{ 
			get { return _isdvd; }
			set { _isdvd = value; }
		}
		public bool IsBluRay 
		{ 
			get { return _isbluray; }
			set { _isbluray = value; }
		}
		public bool IsInstant 
		{ 
			get { return _isinstant; }
			set { _isinstant = value; }
		}
		public int ButtonIndex 
		{ 
			get { return _buttonIndex; }
			set { _buttonIndex = value; }
		}
        public string Rating
        {
            get { return _rating; }
            set { _rating = value; }
        }
        public string MovieRating
        {
            get { return _movieRating; }
            set { _movieRating = value; }
        }
        public bool IsSeries 
        {
            get { return _isSeries; }
            set { _isSeries = value; }
        }
        public bool IsEpisode
        {
            get { return _isEpisode; }
            set { _isEpisode = value; }
        }
        public bool HasEpisodes
        {
            get { return _hasEpisodes; }
            set { _hasEpisodes = value; }
        }
        public string Type
        {
            get { return _type; }
            set { _type = value; }
        }
        public string Runtime
        {
            get { return _runtime; }
            set { _runtime = value; }
        }
        public string TitleRef
        {
            get { return _titleRef; }
            set { _titleRef = value; }
        }
        public string ScreenFormat
        {
            get { return _screenFormat; }
            set { _screenFormat = value; }
        }
        public bool ShowParent
        {
            get { return _showParent; }
            set { _showParent = value; }
        }
        /// <summary>
        /// Nothing enforces that AvailableFrom comes before AvailableTo. Any pair of dates is
        /// accepted.
        /// </summary>
        public DateTime AvailableFrom
        {
            get { return _availableFrom; }
            set { _availableFrom = value; }
        }
        public DateTime AvailableTo
        {
            get { return _availableTo; }
            set { _availableTo = value; }
        }
        public DateTime DVDAvailable
        {
            get { return _dvdAvailable; }
            set { _dvdAvailable = value; }
        }
        public DateTime BlurayAvailable
        {
            get { return _blurayAvailable; }
            set { _blurayAvailable = value; }
        }
        public string Trailer
        {
            get { return _trailer; }
            set { _trailer = value; }
        }
        /// <summary>
        /// Like the other strings that start empty, this returns "" rather than null until a value
        /// is stored.
        /// </summary>
        public string Availability
        {
            get { return _availability; }
            set { _availability = value; }
        }
	}
}
