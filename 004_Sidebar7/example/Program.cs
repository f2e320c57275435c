using System;
using System.Collections.Generic;
using System.Reflection;

namespace Sidebar7Example
{
    /// <summary>
    /// The gadget script's localizing function: calling the object itself translates a name.
    /// </summary>
    [DefaultMember("Translate")]
    public class Localizer
    {
        static readonly Dictionary<string, string> German = new Dictionary<string, string>
        {
            { "Add gadgets", "Minianwendungen hinzufügen" },
            { "Settings", "Einstellungen" },
            { "Always on top", "Immer im Vordergrund" },
            { "Close sidebar", "Sidebar schließen" },
        };

        public string Translate(string name)
        {
            string local;
            return German.TryGetValue(name, out local) ? local : name;
        }
    }

    /// <summary>
    /// Plays the part of the desktop gadget's script, which creates Sidebar7.Sidebar7150 through
    /// COM: Sidebar7Example version "gadget path" width topSpace
    /// </summary>
    static class Program
    {
        static void Main(string[] args)
        {
            Sidebar7.Sidebar7150 sidebar = new Sidebar7.Sidebar7150();
            sidebar.CheckVersion(int.Parse(args[0]));
            sidebar.Init(new Localizer(), args[1], int.Parse(args[2]), int.Parse(args[3]));
            sidebar.Dispose();
        }
    }
}
