// Short runner of the MediaPortal stand-in (not the real host): it loads a plug-in, starts its
// window and drives it with typed commands, printing what the window shows after each one.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using MediaPortal.Configuration;
using MediaPortal.GUI.Library;
using Action = MediaPortal.GUI.Library.Action;

namespace MediaPortal
{
    public static class Host
    {
        /// <summary>
        /// Where commands and the answers to dialogs come from.
        /// </summary>
        public static TextReader Input = Console.In;

        /// <summary>
        /// Installs the plug-in's skin files into the skin folder, creates its window, loads its skin
        /// and page-loads it.
        /// </summary>
        public static GUIWindow Start(string pluginFile)
        {
            Assembly plugin = Assembly.LoadFrom(pluginFile);
            string skin = Config.GetFolder(Config.Dir.Skin);
            Directory.CreateDirectory(skin);
            foreach (string file in Directory.GetFiles(Path.Combine(Path.GetDirectoryName(plugin.Location), "skin")))
                File.Copy(file, Path.Combine(skin, Path.GetFileName(file)), true);
            Type[] windows = plugin.GetExportedTypes().Where(t => typeof(GUIWindow).IsAssignableFrom(t)).ToArray();
            var window = (GUIWindow)Activator.CreateInstance(windows.First(t => !windows.Any(o => o.BaseType == t)));
            window.Init();
            window.OnPageLoad();
            return window;
        }

        /// <summary>
        /// "click ID" clicks a control, "select INDEX" selects a facade item, "open INDEX" selects
        /// it and clicks the facade.
        /// </summary>
        public static void Command(GUIWindow window, string command)
        {
            string[] words = command.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            int number = int.Parse(words[1]);
            GUIFacadeControl facade = window.Facade;
            if (words[0] == "click")
            {
                window.OnClicked(number, window.GetControl(number), Action.ActionType.ACTION_SELECT_ITEM);
                return;
            }
            facade.SelectedListItemIndex = number;
            facade.SelectedListItem.Select(facade);
            if (words[0] == "open")
                window.OnClicked(facade.GetID, facade, Action.ActionType.ACTION_SELECT_ITEM);
        }

        /// <summary>
        /// The facade's items and the GUI properties that are set.
        /// </summary>
        public static string Screen(GUIWindow window)
        {
            var text = new StringBuilder();
            GUIFacadeControl facade = window.Facade;
            for (int i = 0; i < facade.Count; i++)
                text.AppendFormat("{0}. {1} | icon {2} | thumb {3}{4}", i, facade[i].Label, facade[i].IconImage, facade[i].ThumbnailImage, facade[i].IsPlayed ? " | played" : "").AppendLine();
            lock (GUIPropertyManager.Properties)
                foreach (var property in GUIPropertyManager.Properties)
                    text.AppendFormat("  {0} = {1}", property.Key, property.Value).AppendLine();
            return text.ToString();
        }

        static void Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: MediaPortal.exe PLUGIN.dll   (commands: click ID, select INDEX, open INDEX)");
                Environment.Exit(2);
            }
            GUIWindow window = Start(args[0]);
            Console.Write(Screen(window));
            string line;
            while ((line = Input.ReadLine()) != null)
            {
                if (line.Trim() == "") continue;
                try { Command(window, line); }
                catch (Exception e) { Console.WriteLine("! " + e.Message); }
                Console.Write(Screen(window));
            }
        }
    }
}
