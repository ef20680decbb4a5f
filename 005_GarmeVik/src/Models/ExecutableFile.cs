/*
 * Describes an executable by file name, with optional arguments, description and shortcut
 * settings, and a Required flag that defaults to true.
 */
namespace GarmeVik.Models;

public class ExecutableFile
{
    public string FileName { get; set; }
    public string Arguments { get; set; }
    public string Description { get; set; }
    public bool Required { get; set; } = true;
    public string ShortcutName { get; set; }
    public bool CreateShortcut { get; set; }

    /// <summary>
    /// These conversions let a file-name string stand in for an ExecutableFile and back; converting
    /// a null ExecutableFile to string throws.
    /// </summary>
    public static implicit operator ExecutableFile(string filename) => new ExecutableFile() { FileName = filename };
    public static implicit operator string(ExecutableFile file) => file.FileName;
}
