/*
 * Creates a Windows shortcut to a target path and saves the same link object twice: to the current
 * user's desktop and to a subfolder of the all-users Start Menu. The subfolder is created when
 * missing.
 */
using System;
using System.IO;
using System.Runtime.InteropServices.ComTypes;

namespace GarmeVik.Utils
{
    public static class ShortcutsUtil
    {
        public static void CreateShortcut(string description, string path, string name)
        {
            var shellLink = (IShellLink)new ShellLink();
            shellLink.SetDescription(description);
            shellLink.SetPath(path);
            // The working directory is the folder that contains the target.
            shellLink.SetWorkingDirectory(Path.GetDirectoryName(path));

            IPersistFile persistFile = (IPersistFile)shellLink;
            // Save to Desktop
            string desktopPath = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory);

            // Save to Common Start Menu
            string commonStartMenuPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonStartMenu), "Elnono");
            if (!Directory.Exists(commonStartMenuPath))
            {
                Directory.CreateDirectory(commonStartMenuPath);
            }

            // The .lnk extension is appended to name, so callers pass a bare name.
            string shortcutDesktop = Path.Combine(desktopPath, name + ".lnk");
            string shortcutCommon = Path.Combine(commonStartMenuPath, name + ".lnk");

            // Existing shortcuts with the same name are deleted first, so each run replaces both
            // links.
            if (File.Exists(shortcutDesktop))
            {
                File.Delete(shortcutDesktop);
            }
            if (File.Exists(shortcutCommon))
            {
                File.Delete(shortcutCommon);
            }

            persistFile.Save(shortcutDesktop, true);
            persistFile.Save(shortcutCommon, true);
        }
    }
}
