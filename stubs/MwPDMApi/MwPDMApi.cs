// Stand-in for the PDM host's API assembly (MwPDMApi). It is not the host: it does the host's part
// plainly so that the add-in's code can run without it. Options, environment values, paths, the
// user, the language and the host's messages come from an INI settings file named by the
// environment variable MWPDMAPI_SETTINGS (sections [Host], [Environment], [Options], [Messages]).
// Options set at run time are kept in memory. Commands sent to the command shell, and the
// host's document and CAD operations, are appended to the command log ([Host] CommandLog, else
// commands.log beside the settings file) and answered OK. File operations act on the local disk.
// Dialogs of the host answer with the [Host] SelectedFile/SelectedFolder values ("" = cancelled).
using System;
using System.Collections.Generic;
using System.IO;

namespace MwPDMApi
{
    public enum MWOption { MWOPT_SILENT_MODE, MWOPT_USER_NAME, MWOPT_USERS_FOLDER }

    public enum MWLang { MWLANG_EN, MWLANG_ES, MWLANG_FR, MWLANG_IT, MWLANG_DE }

    public static class MWCmd
    {
        public static class WorkingSet { public const string CreateWorkingSet = "CreateWorkingSet"; }
        public static class Revision { public const string EditFreezeDoc = "EditFreezeDoc"; }
    }

    /// <summary>The settings file, read again when MWPDMAPI_SETTINGS names another file.</summary>
    internal static class Settings
    {
        private static Dictionary<string, Dictionary<string, string>> sections;
        private static string loadedFrom;

        internal static string FileName
        {
            get { return Environment.GetEnvironmentVariable("MWPDMAPI_SETTINGS") ?? ""; }
        }

        internal static Dictionary<string, string> Section(string name)
        {
            if (sections == null || loadedFrom != FileName)
            {
                loadedFrom = FileName;
                sections = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);
                Dictionary<string, string> current = null;
                foreach (string raw in System.IO.File.ReadAllLines(FileName))
                {
                    string line = raw.Trim();
                    if (line.Length == 0 || line.StartsWith(";")) continue;
                    if (line.StartsWith("[") && line.EndsWith("]"))
                    {
                        current = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                        sections[line.Substring(1, line.Length - 2).Trim()] = current;
                        continue;
                    }
                    int eq = line.IndexOf('=');
                    if (current != null && eq > 0)
                        current[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
                }
            }
            Dictionary<string, string> found;
            if (!sections.TryGetValue(name, out found))
            {
                found = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                sections[name] = found;
            }
            return found;
        }

        internal static string Get(string section, string key)
        {
            string val;
            return Section(section).TryGetValue(key, out val) ? val : "";
        }

        internal static ShellResult Log(string command, IEnumerable<object> parameters)
        {
            string log = Get("Host", "CommandLog");
            if (log == "") log = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(FileName)), "commands.log");
            List<string> parts = new List<string> { command };
            if (parameters != null)
                foreach (object p in parameters) parts.Add(Convert.ToString(p));
            System.IO.File.AppendAllText(log, string.Join("|", parts) + Environment.NewLine);
            return new ShellResult();
        }
    }

    public class Initialize
    {
        /// <summary>Connects when the settings file exists; null otherwise, as the host does when it is not running.</summary>
        public Application StartConnection2(string application, bool attach, string user)
        {
            return System.IO.File.Exists(Settings.FileName) ? new Application() : null;
        }
    }

    public class ShellResult
    {
        public bool Ok() { return true; }
        public string Item(string name) { return ""; }
    }

    public class Application
    {
        public bool IsConnected() { return System.IO.File.Exists(Settings.FileName); }
        public ShellResult CommandShell(string command) { return Settings.Log(command, null); }
        public ShellResult CommandShell(string command, string[] parameters) { return Settings.Log(command, parameters); }
        public ShellResult CommandShell(string command, object[] parameters) { return Settings.Log(command, parameters); }
        public Options Options() { return new Options(); }
        public PDMSystem PDMSystem() { return new PDMSystem(); }
        public Files File() { return new Files(); }
        public Document Document() { return new Document(); }
        public Commands Commands() { return new Commands(); }
        public CADSystem CADSystem() { return new CADSystem(); }
        public BOM BOM() { return new BOM(); }
        public Browser Browser() { return new Browser(); }
        public Database Database() { return new Database(); }
        public Selection Selection() { return new Selection(); }
        public DBWArm DBWArm() { return new DBWArm(); }
        public Messages Messages() { return new Messages(); }
        public UserInterface UserInterface() { return new UserInterface(); }
        public WorkingSet WorkingSet() { return new WorkingSet(); }
    }

    public class Options
    {
        private static string Name(MWOption option)
        {
            switch (option)
            {
                case MWOption.MWOPT_USER_NAME: return "USER_NAME";
                case MWOption.MWOPT_USERS_FOLDER: return "USERS_DIR";
                default: return "SILENT_MODE";
            }
        }
        public string GetOption(MWOption option) { return GetOptionByName(Name(option)); }
        public void SetOption(MWOption option, string value) { SetOptionByName(Name(option), value); }
        public string GetOptionByName(string name) { return Settings.Get("Options", name); }
        public void SetOptionByName(string name, string value) { Settings.Section("Options")[name] = value; }
    }

    public class PDMSystem
    {
        public string GetEnvironment(string name) { return Settings.Get("Environment", name); }
        public string GetGlobalParametersPath() { return Settings.Get("Host", "GlobalParametersPath"); }
        public int GetSessionId() { return 1; }
        public MWLang GetLang()
        {
            MWLang lang;
            return Enum.TryParse("MWLANG_" + Settings.Get("Host", "Lang"), true, out lang) ? lang : MWLang.MWLANG_EN;
        }
    }

    public class Files
    {
        public bool FileExists(string file) { return System.IO.File.Exists(file); }
        public bool FolderExists(string folder) { return Directory.Exists(folder); }
        public bool CheckReadOnlyFlag(string file) { return (System.IO.File.GetAttributes(file) & FileAttributes.ReadOnly) != 0; }
        public bool CreateDir(string folder, bool recursive) { Directory.CreateDirectory(folder); return Directory.Exists(folder); }
        public bool FileCopy(string source, string target, bool overwrite, bool acquire) { System.IO.File.Copy(source, target, overwrite); return true; }
        public bool FileRename(string source, string target) { System.IO.File.Move(source, target); return true; }
        public void DeleteFile(string file) { System.IO.File.Delete(file); }
        public void SetReadOnlyFlag(string file) { System.IO.File.SetAttributes(file, System.IO.File.GetAttributes(file) | FileAttributes.ReadOnly); }
        public void RemoveReadOnlyFlag(string file) { System.IO.File.SetAttributes(file, System.IO.File.GetAttributes(file) & ~FileAttributes.ReadOnly); }
        public void FileUnLock(string file) { Settings.Log("FileUnLock", new object[] { file }); }
        public void FileLock(string file, string user) { Settings.Log("FileLock", new object[] { file, user }); }
    }

    public class Document
    {
        public ShellResult Rename(string newName, string uid, bool renameFile) { return Settings.Log("Rename", new object[] { newName, uid, renameFile }); }
        public object GetHiddenFilesList(string uid, string ext) { return new string[0]; }
    }

    public class Commands
    {
        public ShellResult CommandShell(string command, string[] parameters) { return Settings.Log(command, parameters); }
    }

    public class CADSystem
    {
        public void Open(string file) { Settings.Log("Open", new object[] { file }); }
        public void Close() { Settings.Log("Close", null); }
        public void SaveAsPDF(string file, bool a, bool b, bool c, bool d, bool e, bool f, bool g) { Settings.Log("SaveAsPDF", new object[] { file }); }
        public ShellResult SaveAsByUniqueId(string uid, string ext, bool copy, ref string file) { return Settings.Log("SaveAsByUniqueId", new object[] { uid, ext, file }); }
    }

    public class BOM
    {
        /// <summary>The stand-in makes no BOM: "" tells the caller that nothing was written.</summary>
        public string ExcelBom(string uid, string parFile, string excelFile) { Settings.Log("ExcelBom", new object[] { uid, parFile, excelFile }); return ""; }
    }

    public class Browser
    {
        public void LoadQuery(string name, string sql, string order, bool append) { Settings.Log("LoadQuery", new object[] { name, sql }); }
    }

    public class Database
    {
        public bool Requery() { Settings.Log("Requery", null); return true; }
    }

    public class Selection
    {
        public string GetSelection() { return Settings.Get("Host", "Selection"); }
    }

    public class DBWArm
    {
        public string GetUserGroup() { return Settings.Get("Host", "UserGroup"); }
        /// <summary>Sign-in is the host's: the stand-in accepts no password.</summary>
        public bool IsCorrectPassword(string user, string password) { return false; }
        public bool IsDeniedFeature(string feature) { return false; }
    }

    public class Messages
    {
        public string LookUp(string key) { return Settings.Get("Messages", key); }
    }

    public class UserInterface
    {
        public string SelectFile(string root, string filter, string title) { return Settings.Get("Host", "SelectedFile"); }
        public string SelectDir(string root, string title) { return Settings.Get("Host", "SelectedFolder"); }
    }

    public class WorkingSet
    {
        public string GetCurrentWSQuery() { return ""; }
    }
}
