// Plain stand-in for the MediaPortal host (not rebuilt): only the parts of its GUI library, its
// configuration folders and its dialogs that the MyNetFlix plug-in calls. Controls are plain
// objects that the host runner (Host.cs) reads and drives; nothing is drawn.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;

namespace MediaPortal.Configuration
{
    public static class Config
    {
        public enum Dir { Config, Thumbs, Database, Skin }

        /// <summary>
        /// The host's home, from the MEDIAPORTAL_HOME setting; as in the real host the thumbs and
        /// database folders lie inside the config folder.
        /// </summary>
        public static string Home = Environment.GetEnvironmentVariable("MEDIAPORTAL_HOME") ?? "MediaPortal";

        public static string GetFolder(Dir dir)
        {
            // Every folder is derived from Home here. MediaPortal reads its folder locations from
            // its own directory settings instead.
            string config = Path.Combine(Path.GetFullPath(Home), "config");
            switch (dir)
            {
                case Dir.Thumbs: return Path.Combine(config, "thumbs");
                case Dir.Database: return Path.Combine(config, "database");
                case Dir.Skin: return Path.Combine(Path.GetFullPath(Home), "skin");
                default: return config;
            }
        }
    }
}

namespace MediaPortal.GUI.Library
{
    [AttributeUsage(AttributeTargets.Field)]
    public class SkinControlAttribute : Attribute
    {
        public SkinControlAttribute(int id) { ID = id; }
        public int ID { get; private set; }
    }

    public static class Log
    {
        public static void Info(string format, params object[] args) { Write("INFO", format, args); }
        public static void Error(string format, params object[] args) { Write("ERROR", format, args); }
        public static void Debug(string format, params object[] args) { Write("DEBUG", format, args); }

        static void Write(string level, string format, object[] args)
        {
            // Log lines go to standard error in this stub, while MediaPortal writes them to its
            // log files.
            Console.Error.WriteLine(level + " " + (args.Length == 0 ? format : string.Format(format, args)));
        }
    }

    public static class GUIPropertyManager
    {
        internal static readonly SortedDictionary<string, string> Properties = new SortedDictionary<string, string>();

        public static void SetProperty(string tag, string value)
        {
            lock (Properties) Properties[tag] = value;
        }

        public static string GetProperty(string tag)
        {
            lock (Properties) return Properties.TryGetValue(tag, out string value) ? value : "";
        }
    }

    public static class GUIGraphicsContext
    {
        public static string Skin { get { return Configuration.Config.GetFolder(Configuration.Config.Dir.Skin); } }
    }

    public class Action
    {
        public enum ActionType { ACTION_SELECT_ITEM = 7 }
    }

    public class GUIControl
    {
        public int GetID { get; internal set; }
    }

    public class GUIButtonControl : GUIControl { }

    public class GUISortButtonControl : GUIButtonControl { }

    public class GUIImage : GUIControl { }

    public class GUIListItem
    {
        public delegate void ItemSelectedHandler(GUIListItem item, GUIControl parent);
        public event ItemSelectedHandler OnItemSelected;

        public GUIListItem(string label) { Label = label; }
        public string Label { get; set; }
        public string IconImage { get; set; }
        public string ThumbnailImage { get; set; }
        public object TVTag { get; set; }
        public bool IsPlayed { get; set; }

        internal void Select(GUIControl parent)
        {
            if (OnItemSelected != null) OnItemSelected(this, parent);
        }
    }

    /// <summary>
    /// The list the plug-in fills; the host selects an item by its index.
    /// </summary>
    public class GUIFacadeControl : GUIControl
    {
        readonly List<GUIListItem> items = new List<GUIListItem>();

        public void Add(GUIListItem item) { items.Add(item); }
        public void Clear() { items.Clear(); SelectedListItemIndex = 0; }
        public int Count { get { return items.Count; } }
        public GUIListItem this[int index] { get { return items[index]; } }
        public int SelectedListItemIndex { get; set; }
        public GUIListItem SelectedListItem { get { return SelectedListItemIndex < items.Count ? items[SelectedListItemIndex] : null; } }
    }

    public class GUIWindow
    {
        public enum Window { WINDOW_VIRTUAL_KEYBOARD = 1002, WINDOW_DIALOG_YES_NO = 2002 }

        readonly Dictionary<int, GUIControl> controls = new Dictionary<int, GUIControl>();

        public virtual int GetID { get; set; }

        public virtual bool Init() { return true; }

        /// <summary>
        /// Reads the skin file's controls and binds each [SkinControl] field to the control of its id.
        /// </summary>
        public bool Load(string skinFile)
        {
            foreach (XElement control in XElement.Load(skinFile).Descendants("control"))
            {
                int id = (int)control.Element("id");
                switch ((string)control.Element("type"))
                {
                    case "button": controls[id] = new GUIButtonControl(); break;
                    case "sortbutton": controls[id] = new GUISortButtonControl(); break;
                    case "facadeview": controls[id] = new GUIFacadeControl(); break;
                    case "image": controls[id] = new GUIImage(); break;
                }
                controls[id].GetID = id;
            }
            for (Type type = GetType(); type != typeof(GUIWindow); type = type.BaseType)
                foreach (FieldInfo field in type.GetFields(BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.DeclaredOnly))
                    foreach (SkinControlAttribute attribute in field.GetCustomAttributes(typeof(SkinControlAttribute), false))
                        if (controls.ContainsKey(attribute.ID)) field.SetValue(this, controls[attribute.ID]);
            return true;
        }

        internal GUIFacadeControl Facade
        {
            get { return controls.Values.OfType<GUIFacadeControl>().FirstOrDefault(); }
        }

        public GUIControl GetControl(int id)
        {
            return controls.TryGetValue(id, out GUIControl control) ? control : null;
        }

        protected internal virtual void OnPageLoad() { }

        protected internal virtual void OnClicked(int controlId, GUIControl control, Action.ActionType actionType) { }
    }

    public static class GUIWindowManager
    {
        public static GUIWindow GetWindow(int id)
        {
            if (id == (int)GUIWindow.Window.WINDOW_VIRTUAL_KEYBOARD) return new Dialogs.VirtualKeyboard();
            // In this stub, any id other than the virtual keyboard's gives a new yes/no dialog.
            // MediaPortal returns the window registered under that id.
            return new Dialogs.GUIDialogYesNo();
        }
    }
}

namespace MediaPortal.Dialogs
{
    using MediaPortal.GUI.Library;

    /// <summary>
    /// Shows its heading and lines, and takes the user's answer from the host's next input line.
    /// </summary>
    public class GUIDialogYesNo : GUIWindow
    {
        readonly List<string> lines = new List<string>();

        public void SetHeading(string heading) { lines.Add(heading); }
        /// <summary>
        /// The line number is ignored here and lines are kept in call order. MediaPortal's dialog
        /// sets the line with that number.
        /// </summary>
        public void SetLine(int number, string text) { lines.Add(text); }
        public bool IsConfirmed { get; private set; }

        public void DoModal(int parentId)
        {
            Console.WriteLine(string.Join(Environment.NewLine, lines) + Environment.NewLine + "[yes/no]");
            // Nothing is drawn: the answer is the next line of Host.Input, and only a line
            // starting with y or Y confirms. At end of input the answer is no.
            IsConfirmed = (Host.Input.ReadLine() ?? "").Trim().StartsWith("y", StringComparison.OrdinalIgnoreCase);
        }
    }

    /// <summary>
    /// Takes the typed text from the host's next input line.
    /// </summary>
    public class VirtualKeyboard : GUIWindow
    {
        public string Text { get; set; }
        public bool IsConfirmed { get; private set; }

        public void Reset() { Text = ""; }

        public void DoModal(int parentId)
        {
            Console.WriteLine("[type a text]");
            Text = Host.Input.ReadLine();
            IsConfirmed = !string.IsNullOrEmpty(Text);
        }
    }
}

// Namespaces that the plug-in's usings name; nothing in them is called.
namespace MediaPortal.Util { public static class Utils { } }
namespace MediaPortal.Player { public static class g_Player { } }
namespace MediaPortal.Playlists { public class PlayList { } }
namespace MediaPortal.Database { public static class DatabaseUtility { } }
namespace MediaPortal.Video.Database { public static class VideoDatabase { } }
