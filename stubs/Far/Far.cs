// Stand-in for the host program Far and its .NET bridge (Far.NET), which can't run here: the types and
// the host object that the plugin calls, and a start that loads the plugin and takes typed commands.
// It reads the user's answers from a TextReader and shows everything on a TextWriter.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace Far.NET {
    public delegate void PluginsMenuItemOnOpenDelegate(object item, int from);
    public delegate void FarOnPrefixDelegate(string command);

    public class HandlerWithTwoArg {
        private readonly PluginsMenuItemOnOpenDelegate handler;
        public HandlerWithTwoArg(PluginsMenuItemOnOpenDelegate handler) { this.handler = handler; }
        public void Invoke(object item, int from) { handler(item, from); }
    }
    public class HandlerWithOneArg {
        private readonly FarOnPrefixDelegate handler;
        public HandlerWithOneArg(FarOnPrefixDelegate handler) { this.handler = handler; }
        public void Invoke(string command) { handler(command); }
    }

    public class PluginsMenuItem {
        public string Name { get; set; }
        public List<HandlerWithTwoArg> OnOpen { get; } = new List<HandlerWithTwoArg>();
    }

    public class PanelItem {
        public string Name { get; }
        public bool IsFolder { get; }
        public PanelItem(string name, bool isFolder) { Name = name; IsFolder = isFolder; }
    }
    public class PanelItems {
        private readonly List<PanelItem> items;
        public PanelItems(IEnumerable<PanelItem> items) { this.items = items.ToList(); }
        public int Size { get { return items.Count; } }
        public PanelItem Item(int index) { return items[index]; }
    }
    /// <summary>The working directory's folders and files; the cursor starts on "..".</summary>
    public class Panel {
        public PanelItem Current { get; private set; } = new PanelItem("..", true);
        public PanelItems Selected { get; private set; } = new PanelItems(new PanelItem[0]);

        /// <summary>
        /// Re-reads the process's working directory on every call, whereas a Far panel lists the
        /// directory that the panel itself shows.
        /// </summary>
        private static IEnumerable<PanelItem> Items() {
            DirectoryInfo here = new DirectoryInfo(Directory.GetCurrentDirectory());
            return new[] { new PanelItem("..", true) }
                .Concat(here.GetDirectories().Select(d => new PanelItem(d.Name, true)))
                .Concat(here.GetFiles().Select(f => new PanelItem(f.Name, false)));
        }
        internal bool SetCursor(string name) {
            PanelItem item = Items().FirstOrDefault(i => i.Name == name);
            if (item != null) Current = item;
            return item != null;
        }
        /// <summary>Selects the named items; returns the names that are not in the panel.</summary>
        internal string[] Select(string[] names) {
            List<PanelItem> items = Items().ToList();
            Selected = new PanelItems(items.Where(i => i.Name != ".." && names.Contains(i.Name)));
            return names.Except(items.Select(i => i.Name)).ToArray();
        }
    }

    public class Editor {
        private readonly TextWriter output;
        public string Text { get; private set; } = "";
        public Editor(TextWriter output) { this.output = output; }
        /// <summary>
        /// Appends to the end of Text and echoes the whole text, whereas a Far editor inserts at
        /// the cursor position.
        /// </summary>
        public void Insert(string text) {
            Text += text;
            output.WriteLine("Editor: " + Text);
        }
    }

    public class Menu {
        private readonly Host host;
        public Menu(Host host) { this.host = host; }
        public string Title { get; set; }
        public List<string> Items { get; } = new List<string>();
        /// <summary>
        /// AutoAssignHotkeys and WrapCursor are only stored; Show ignores them and offers Title and
        /// Items as numbered lines through Host.Choose.
        /// </summary>
        public bool AutoAssignHotkeys { get; set; }
        public bool WrapCursor { get; set; }
        public int Selected { get; private set; } = -1;
        /// <summary>False when the user cancels.</summary>
        public bool Show() {
            Selected = host.Choose(Title, Items);
            return Selected >= 0;
        }
    }

    public class Message {
        private readonly TextWriter output;
        public Message(TextWriter output) { this.output = output; }
        public string Header { get; set; }
        public bool LeftAligned { get; set; }
        public List<string> Body { get; } = new List<string>();
        public List<string> Buttons { get; } = new List<string>();
        /// <summary>
        /// Always returns 0, as if the first button were pressed, whereas Far's message returns the
        /// index of the chosen button, or -1 when the user cancels.
        /// </summary>
        public int Show() {
            int width = Body.Select(row => row.Length).DefaultIfEmpty(0).Max();
            output.WriteLine("== " + Header + " ==");
            foreach (string row in Body) output.WriteLine("| " + (LeftAligned ? row : row.PadLeft((width + row.Length) / 2)));
            output.WriteLine(string.Join(" ", Buttons.Select(b => "[ " + b + " ]")));
            return 0;
        }
    }

    /// <summary>The host object that the plugin gets through its Far property.</summary>
    public class Host {
        private const string Help = "Commands: PREFIX:TEXT, panels, editor, area N, cursor NAME, select [NAME ...], exit";
        private readonly TextReader input;
        private readonly TextWriter output;
        private readonly Dictionary<string, HandlerWithOneArg> prefixes = new Dictionary<string, HandlerWithOneArg>(StringComparer.OrdinalIgnoreCase);
        private readonly List<PluginsMenuItem> pluginsMenu = new List<PluginsMenuItem>();
        private string clipboard = "";

        public Host(TextReader input, TextWriter output) {
            this.input = input;
            this.output = output;
            Editor = new Editor(output);
        }
        public Editor Editor { get; }
        public Panel Panel { get; } = new Panel();
        public string Clipboard {
            get { return clipboard; }
            // Only keeps the text and echoes it, unlike Far, which puts it on the system
            // clipboard.
            set { clipboard = value; output.WriteLine("Clipboard: " + value); }
        }

        public PluginsMenuItem CreatePluginsMenuItem() { return new PluginsMenuItem(); }
        public void RegisterPluginsMenuItem(PluginsMenuItem item) { pluginsMenu.Add(item); }
        public void UnregisterPluginsMenuItem(PluginsMenuItem item) { pluginsMenu.Remove(item); }
        public void RegisterPrefix(string prefix, HandlerWithOneArg handler) { prefixes[prefix] = handler; }
        public void Msg(string text, string title) { output.WriteLine("[" + title + "] " + text); }
        public object CreateObject(string name) {
            if (name == "Menu") return new Menu(this);
            if (name == "Message") return new Message(output);
            throw new ArgumentException("No such object: " + name);
        }

        /// <summary>Shows the items and reads the zero-based position of the user's choice; anything
        /// else, or the end of input, cancels and gives -1.</summary>
        internal int Choose(string title, IList<string> items) {
            output.WriteLine("== " + title + " ==");
            for (int i = 0; i < items.Count; i++) output.WriteLine(i + ": " + items[i]);
            output.Write("choice> ");
            int choice;
            if (int.TryParse(input.ReadLine(), out choice) && choice >= 0 && choice < items.Count) return choice;
            output.WriteLine("Cancelled");
            return -1;
        }

        /// <summary>Loads the plugin, attaches it, takes commands until "exit" or the end of input,
        /// then detaches it.</summary>
        public void Run(string pluginPath) {
            Assembly.LoadFrom(pluginPath);
            object plugin = Microsoft.VisualBasic.Interaction.CreateObject("Far.Plugin.NET.vb");
            PropertyInfo far = plugin.GetType().GetProperty("Far");
            far.SetValue(plugin, this);
            output.WriteLine("Plugin attached. " + Help);
            string line;
            output.Write("far> ");
            while ((line = input.ReadLine()) != null && line.Trim() != "exit") {
                try {
                    Command(line);
                } catch (Exception e) {
                    output.WriteLine("Error: " + e.GetBaseException().Message);
                }
                output.Write("far> ");
            }
            far.SetValue(plugin, null);
        }

        public void Command(string line) {
            int colon = line.IndexOf(':');
            HandlerWithOneArg handler;
            if (colon > 0 && prefixes.TryGetValue(line.Substring(0, colon), out handler)) {
                handler.Invoke(line.Substring(colon + 1));
                return;
            }
            string[] words = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            string rest = string.Join(" ", words.Skip(1));
            int from;
            switch (words.FirstOrDefault()) {
                case null: break;
                case "panels": OpenPluginsMenu(1); break;
                case "editor": OpenPluginsMenu(5); break;
                case "area" when int.TryParse(rest, out from): OpenPluginsMenu(from); break;
                case "cursor":
                    if (!Panel.SetCursor(rest)) output.WriteLine("Not in the panel: " + rest);
                    break;
                case "select":
                    foreach (string missing in Panel.Select(words.Skip(1).ToArray())) output.WriteLine("Not in the panel: " + missing);
                    break;
                default: output.WriteLine(Help); break;
            }
        }

        /// <summary>Lists the registered items by Name and calls the chosen one's OnOpen handlers.</summary>
        private void OpenPluginsMenu(int from) {
            if (pluginsMenu.Count == 0) {
                output.WriteLine("The plugins menu is empty");
                return;
            }
            int choice = Choose("Plugins", pluginsMenu.Select(i => i.Name).ToList());
            if (choice < 0) return;
            PluginsMenuItem item = pluginsMenu[choice];
            foreach (HandlerWithTwoArg handler in item.OnOpen) handler.Invoke(item, from);
        }

        public static int Main(string[] args) {
            if (args.Length != 1) {
                Console.Error.WriteLine("Usage: mono Far.exe PLUGIN.dll");
                return 2;
            }
            new Host(Console.In, Console.Out).Run(args[0]);
            return 0;
        }
    }
}
