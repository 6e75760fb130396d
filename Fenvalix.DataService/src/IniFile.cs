/*
 * Reads string values from an INI file through the Win32 GetPrivateProfileString call. Both the
 * file name and the section default to the executing assembly's name.
 */
using System.Reflection;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace Fenvalix.DataService;

#region IniFile class
public class IniFile
{
    string Path;
    string EXE = Assembly.GetExecutingAssembly().GetName().Name;

    [DllImport("kernel32", CharSet=CharSet.Unicode)]
    private static extern int GetPrivateProfileString (string section, string key, string Default, StringBuilder retVal, int size, string filePath);

    public IniFile(string IniPath = null) 
    { 
        // A relative path resolves against the current directory.
        Path = new FileInfo(IniPath ?? EXE + ".ini").FullName.ToString(); 
    }

    public string Read(string Key, string Section = null)
    {
        var retVal = new StringBuilder(255);
        // The 255-character buffer truncates longer values; a missing key yields "".
        GetPrivateProfileString(Section ?? EXE, Key, "", retVal, 255, Path);
        return retVal.ToString();
    }

    public bool KeyExists(string Key,string Section = null)
    {
        // A key that is present with an empty value also reports false.
        return (Read(Key,Section).Length > 0);
    }
}
#endregion
