/*
 * Wraps a connection to the MwPDMApi library for the rest of the program. Most members go through
 * MwPdmApp, a lazily created connection that checks itself on each access and reconnects once when
 * it finds itself disconnected. Properties cache environment facts on first read (connection
 * strings, user identity, language, global parameters path, build info, default directory, first
 * revision), using an empty string or zero as "not loaded yet". Option lookups ask the library by
 * name and fall back to the dbwapp.par file in the global parameters folder, while dbwconn.par is
 * parsed once into a dictionary. File, document and shell operations check their inputs, save the
 * silent-mode option and force it to "1" around the library call, then restore it, reporting
 * results as booleans and numeric failure codes.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;
using MwPDMApi;
using System.Diagnostics;

/// <summary>
/// Holds one library connection plus a set of lazily filled caches for one process. Some members
/// reach the library through SharedCode.MyMwPdmApi rather than through this instance, so both paths
/// must point at a usable connection for those members to work.
/// </summary>
public class DaldeRioPDMApi
{
    /// <summary>
    /// Name of the host application used to open the connection. Empty means no known host process
    /// was found on the last scan.
    /// </summary>
    private string _runningApp;
    /// <summary>
    /// Initialize object that opens connections. MwPdmApp sets it to null when the connection
    /// drops, so MwPdmInit builds a fresh one for the retry.
    /// </summary>
    private Initialize _m_int;
    /// <summary>
    /// Live connection object that most public members use; it is reached only through MwPdmApp.
    /// </summary>
    private Application _m_app;
    /// <summary>
    /// Cached main connection string. An empty string means ConnStr has not built it yet.
    /// </summary>
    private string _connStr = "";
    /// <summary>
    /// Cached DBWCust connection string, built and cached by DbwCustConnStr in the same way as the
    /// main one.
    /// </summary>
    private string _dbwcustConnStr = "";
    private string _defaultDirectory = "";
    /// <summary>
    /// Key/value pairs read from dbwconn.par. Null until DbwConnDictionary first runs, then kept
    /// for the life of the object, even if it stays empty.
    /// </summary>
    private Dictionary<string, string> dbwconnDictionary;
    private string _firstRev = "";
    /// <summary>
    /// Build date, major version and service pack are all filled together by SetBuildInfo. Zero is
    /// the "not loaded" marker, so a value that really parses as zero makes each read parse again.
    /// </summary>
    private int _buildDate = 0;
    private int _majorVersion = 0;
    private decimal _servicePack = 0;
    private string _myUserName = "";
    private string _myUserId = "";
    private string _myUserFolder = "";
    private string _myDbwarmGroup = "";
    private string _lang = "";
    /// <summary>
    /// Cached global parameters folder. Once set it always ends with a backslash.
    /// </summary>
    private string _gpp = "";

    /// <summary>
    /// The process list is rescanned on every read while the cached value is empty, so when no
    /// known host process is running, each access pays for a full scan.
    /// </summary>
    public string RunningApp
    {
        get
        {
            if (string.IsNullOrEmpty(_runningApp))
            {
                _runningApp = GetRunningApplication();
            }

            return _runningApp;
        }
    }
    /// <summary>
    /// Creates the Initialize object on first use. It is created again after MwPdmApp clears _m_int
    /// because of a lost connection.
    /// </summary>
    private Initialize MwPdmInit
    {
        get
        {
            
            if (_m_int == null)
            {
                SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                _m_int = new Initialize();
                if (_m_int == null)
                {
                    SharedCode.Log.WriteFatal("Unable to create new MwPDMApi.Initialize!", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }

                SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }

            return _m_int;
        }
    }
    /// <summary>
    /// Returns the connection and also checks its health. On first use it opens the connection with
    /// StartConnection2 for RunningApp. On each later access it calls IsConnected, and if that
    /// fails or throws it makes one reconnect attempt. The result can still be null or
    /// disconnected, which callers guard with null and IsConnected checks.
    /// </summary>
    private Application MwPdmApp
    {
        get
        {
            if (_m_app == null)
            {
                SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                string runningApp = this.RunningApp;
                SharedCode.Log.WriteInfo("DaldeRio PDM running application: [" + runningApp + "]", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                // The host application name chosen by GetRunningApplication is passed through
                // unchanged. If no known process runs, that name is an empty string.
                _m_app = MwPdmInit.StartConnection2(runningApp, true, "");
                if (_m_app == null)
                {
                    SharedCode.Log.WriteFatal("StartConnection2(" + runningApp + ", true) failed!", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }

                SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }

            // This health check runs on every access to the property. An expression that touches
            // MwPdmApp three times, as ConnStr does, therefore checks the connection three times.
            if (_m_app != null)
            {
                bool isConnected = false;
                try
                {
                    isConnected = _m_app.IsConnected();
                }
                catch (Exception ex)
                {
                    isConnected = false;
                    SharedCode.Log.WriteError(ex, "Unable to run MwPdmApi.IsConnected()", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }

       
                if (!isConnected)
                {
                    // Clearing the initializer makes MwPdmInit create a new Initialize for the
                    // retry, instead of reusing the one behind the dropped connection.
                    _m_int = null;

                    string runningApp = this.RunningApp;
                    SharedCode.Log.WriteDebug("Got disconnected from the MwPdmApi.dll - reconnecting to [" + runningApp + "]", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());

                    _m_app = MwPdmInit.StartConnection2(runningApp, true, "");
                    
                    // Reset before the retry so that a null result from StartConnection2 is
                    // treated as not connected, rather than keeping the earlier false by chance.
                    isConnected = false;
                    if (_m_app != null)
                    {
                        try
                        {
                            isConnected = _m_app.IsConnected();
                        }
                        catch (Exception ex)
                        {
                            isConnected = false;
                            SharedCode.Log.WriteError(ex, "Unable to run MwPdmApi.IsConnected()", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                        }
                    }

                    // Only one reconnect attempt is made per access. After a failure it is logged
                    // and the possibly unusable object is returned, and the next access tries
                    // again from the start.
                    if (!isConnected)
                    {
                        SharedCode.Log.WriteFatal("Reconnecting StartConnection2(" + runningApp + ", true) failed!", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    }
                }
            }

            return _m_app;
        }
    }
    /// <summary>
    /// Parses dbwconn.par from the global parameters folder once. Blank lines and lines starting
    /// with ';' are skipped. Each other line is split at its first space into an uppercased key and
    /// a value. A missing or unreadable file leaves an empty dictionary that is cached and never
    /// reread.
    /// </summary>
    private Dictionary<string, string> DbwConnDictionary
    {
        get
        {
            if (dbwconnDictionary == null)
            {
                dbwconnDictionary = new Dictionary<string, string>();
                string fn = Path.Combine(this.GlobalParametersPath, "dbwconn.par");
                if (File.Exists(fn))
                {
                    StreamReader sr = null;
                    try
                    {
                        sr = new StreamReader(fn);
                    }
                    catch (Exception ex)
                    {
                        SharedCode.Log.WriteError(ex, "Unable to read dbwconn.par file: " + fn, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                        sr = null;
                    }

                    if (sr != null)
                    {
                        string content = sr.ReadToEnd();
                        sr.Close();
                        if (!string.IsNullOrEmpty(content) && !string.IsNullOrWhiteSpace(content))
                        {
                            // Lines are split only on Environment.NewLine (CR LF on Windows), so
                            // the file's lines must use that separator to be read one by one.
                            string[] lines = content.Split(new string[] {Environment.NewLine}, StringSplitOptions.None);
                            foreach (string line in lines)
                            {
                                if (!string.IsNullOrEmpty(line.Trim()) && !string.IsNullOrWhiteSpace(line.Trim()) && !line.Trim().StartsWith(";"))
                                {
                                    string val = line.Trim();
                                    // Example: a trimmed line "SERVER  host1" has its first space
                                    // at 6, so the key is "SERVER" and the value is " host1". Only
                                    // the first space is removed, so the second one stays in the
                                    // value.
                                    int sep = val.IndexOf(" ");

                                    // The separator must sit after at least one character and
                                    // before the last one, so a key with no value, such as "KEY ",
                                    // is ignored.
                                    if (sep > 0 && sep < val.Length - 1)
                                    {
                                        string left = val.Substring(0, sep).ToUpper();
                                        string right = val.Substring(sep + 1);
                                        // When a key repeats, the first occurrence in the file
                                        // wins and later ones are dropped silently.
                                        if (!dbwconnDictionary.ContainsKey(left))
                                        {
                                            dbwconnDictionary.Add(left, right);
                                        }
                                    }
                                }
                            }
                        }
                    }
                    
                }
            }
            return dbwconnDictionary;
        }
    }

    /// <summary>
    /// Builds the main ODBC connection string the first time it is read. The value comes from the
    /// DSN, UID and PWD environment values of the connected system. Only a masked copy of the
    /// string is logged.
    /// </summary>
    public string ConnStr
    {
        get
        {
            if (_connStr == "")
            {
                SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                // Fallback used when there is no connection. Because this string is not empty, it
                // is cached too, and later reads return it even after the connection comes up.
                string connStr = "DSN=DBWorks;";
                if (this.MwPdmApp != null)
                {
                    if (this.MwPdmApp.IsConnected())
                    {
                        // UID and PWD are read through SharedCode.MyMwPdmApi, not through this
                        // instance, so both must be connected for this branch to succeed.
                        connStr = "DSN=" + MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionDSN") + ";UID=" + SharedCode.MyMwPdmApi.MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionUID") + ";PWD=" + SharedCode.MyMwPdmApi.MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionPWD");

                        // When the DSN environment value is itself a "FILEDSN=..." entry, the
                        // "DSN=" prefix would double the keyword. The string is rebuilt without
                        // the prefix so the value stands as the first key.
                        if (connStr.Contains("FILEDSN"))
                        {
                            connStr = MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionDSN") + ";UID=" + SharedCode.MyMwPdmApi.MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionUID") + ";PWD=" + SharedCode.MyMwPdmApi.MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionPWD");
                        }
                    }
                }
                SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), MaskPassword(connStr));
                SharedCode.Log.WriteInfo("Main Database Connection String: " + MaskPassword(connStr));
                _connStr = connStr;
            }
            return _connStr;
        }
    }
    /// <summary>
    /// Same process as ConnStr but for the DBWCust database. It uses the DBWCust DSN value while
    /// sharing the main UID and PWD.
    /// </summary>
    public string DbwCustConnStr
    {
        get
        {
            if (_dbwcustConnStr == "")
            {
                SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                // Fallback used without a connection. Like ConnStr, this fallback is cached once
                // it is produced.
                string connStr = "DSN=DBWCust;";
                if (this.MwPdmApp != null)
                {
                    if (this.MwPdmApp.IsConnected())
                    {
                        connStr = "DSN=" + MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionDBWCustDSN") + ";UID=" + SharedCode.MyMwPdmApi.MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionUID") + ";PWD=" + SharedCode.MyMwPdmApi.MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionPWD");

                        if (connStr.Contains("FILEDSN"))
                        {
                            connStr = MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionDBWCustDSN") + ";UID=" + SharedCode.MyMwPdmApi.MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionUID") + ";PWD=" + SharedCode.MyMwPdmApi.MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionPWD");
                        }
                    }
                }
                SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), MaskPassword(connStr));
                SharedCode.Log.WriteInfo("DBWCust Database Connection String: " + MaskPassword(connStr));
                _dbwcustConnStr = connStr;
            }
            return _dbwcustConnStr;
        }
    }
    /// <summary>
    /// Cuts everything from the first ";PWD=" (any case) onward and appends ";PWD=****". Example:
    /// "DSN=x;UID=u;PWD=abc;X=1" becomes "DSN=x;UID=u;PWD=****", so any keys after the password are
    /// dropped from the logged copy too.
    /// </summary>
    private static string MaskPassword(string connStr)
    {
        int idx = connStr.IndexOf(";PWD=", StringComparison.OrdinalIgnoreCase);
        return idx < 0 ? connStr : connStr.Substring(0, idx) + ";PWD=****";
    }
    /// <summary>
    /// Lazily computes the first revision label via GetVeryFirstRevision. That method always
    /// returns a non-empty value ("00" at worst), so the computation runs once.
    /// </summary>
    public string FirstRev
    {
        get
        {
            if (string.IsNullOrEmpty(_firstRev))
            {
                _firstRev = GetVeryFirstRevision();
            }

            return _firstRev;
        }
    }

    /// <summary>
    /// Lazily parsed with the other build fields. A build date of zero, from a failed parse,
    /// triggers a new SetBuildInfo call on every read.
    /// </summary>
    public int BuildDate
    {
        get
        {
            if (_buildDate == 0)
            {
                SetBuildInfo();
            }

            return _buildDate;
        }
    }
    /// <summary>
    /// Shares SetBuildInfo with BuildDate. A zero major version reparses the whole version string
    /// on each read.
    /// </summary>
    public int MajorVersion
    {
        get
        {
            if (_majorVersion == 0)
            {
                SetBuildInfo();
            }

            return _majorVersion;
        }
    }
    /// <summary>
    /// A service pack of zero, which includes builds with no "SP" part, makes every read call
    /// SetBuildInfo again.
    /// </summary>
    public decimal ServicePack
    {
        get
        {
            if (_servicePack == decimal.Zero)
            {
                SetBuildInfo();
            }

            return _servicePack;
        }
    }
    /// <summary>
    /// The user name comes from the library's user-name option. It is cached only when non-empty,
    /// so an empty option value is queried again on each read.
    /// </summary>
    public string MyUserName
    {
        get
        {
            if (string.IsNullOrEmpty(_myUserName))
            {
                SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                _myUserName = MwPdmApp.Options().GetOption(MWOption.MWOPT_USER_NAME);
                SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), _myUserName);
                SharedCode.Log.WriteInfo("My User Name [" + _myUserName + "]");
            }
            return _myUserName;
        }
    }
    /// <summary>
    /// Resolves the database USER_ID for the current user within the current group. It first
    /// matches the name as a USER_ID, then as a FULLNAME. If neither matches, it uses the user name
    /// itself, so the result is empty only when the user name is empty.
    /// </summary>
    public string MyUserId
    {
        get
        {
            if (string.IsNullOrEmpty(_myUserId))
            {
                SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                // Single quotes are doubled so names such as O'Neil stay inside the SQL string
                // literals. Reading MyDbwarmGroup here may run its own option lookup.
                string sql = "SELECT USER_ID FROM DBWORKS_USERS WHERE USER_ID = '" + MyUserName.Replace("'","''") + "' AND GROUP_ID = '" + MyDbwarmGroup.Replace("'", "''") + "'";
                string val = SharedCode.DBConnection.GetValue(sql);

                // An empty result from GetValue is the signal to try the full-name column instead.
                if (val == "")
                {
                    sql = "SELECT USER_ID FROM DBWORKS_USERS WHERE FULLNAME = '" + MyUserName.Replace("'", "''") + "' AND GROUP_ID = '" + MyDbwarmGroup.Replace("'", "''") + "'";
                    val = SharedCode.DBConnection.GetValue(sql);
                }

                if (val != "")
                {
                    _myUserId = val;
                }
                else
                {
                    _myUserId = MyUserName;
                }
               
                SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), _myUserId);
                SharedCode.Log.WriteInfo("My User_ID [" + _myUserId + "]");
            }
            return _myUserId;
        }
    }

    /// <summary>
    /// Joins the library's users folder with the user name, turning spaces and dots into
    /// underscores. Example: users folder "U:\Users" and name "a.b c" give "U:\Users\a_b_c".
    /// </summary>
    public string MyUserFolder
    {
        get
        {
            if (string.IsNullOrEmpty(_myUserFolder))
            {
                string val = MwPdmApp.Options().GetOption(MWOption.MWOPT_USERS_FOLDER);
                _myUserFolder = Path.Combine(val, MyUserName.Replace(" ","_").Replace(".","_"));
            }
            return _myUserFolder;
        }
    }
    /// <summary>
    /// The group is read from the library only when option OK_DBWARM is "1". Otherwise it stays
    /// empty, and because empty means "not loaded", every read repeats the trace and the option
    /// lookup.
    /// </summary>
    public string MyDbwarmGroup
    {
        get
        {
            if (string.IsNullOrEmpty(_myDbwarmGroup))
            {
                SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());

                _myDbwarmGroup = "";
                if (GetOption("OK_DBWARM") == "1")
                {
                    _myDbwarmGroup = MwPdmApp.DBWArm().GetUserGroup();
                }
                SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), _myDbwarmGroup);
                SharedCode.Log.WriteInfo("My DBWarm Group [" + _myDbwarmGroup + "]");
            }
            return _myDbwarmGroup;
        }
    }
    /// <summary>
    /// Maps the library's language enum to a two-letter code. Any language not listed, or an empty
    /// result, becomes "EN". After that the value is never empty, so the mapping runs only once.
    /// </summary>
    public string Lang
    {
        get
        {
            if (string.IsNullOrEmpty(_lang) || string.IsNullOrWhiteSpace(_lang))
            {
                SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());

                switch (MwPdmApp.PDMSystem().GetLang())
                {
                    case MWLang.MWLANG_EN:
                        _lang = "EN";
                        break;
                    case MWLang.MWLANG_ES:
                        _lang = "ES";
                        break;
                    case MWLang.MWLANG_FR:
                        _lang = "FR";
                        break;
                    case MWLang.MWLANG_IT:
                        _lang = "IT";
                        break;
                    case MWLang.MWLANG_DE:
                        _lang = "DE";
                        break;
                    default:
                        break;
                }


                if (string.IsNullOrEmpty(_lang) || string.IsNullOrWhiteSpace(_lang))
                {
                    _lang = "EN";
                }
                SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), _lang);
            }

            return _lang;
        }
    }

    /// <summary>
    /// Asks the library for the global parameters folder. It uses a fixed fallback folder when the
    /// answer is blank or the folder does not exist, and otherwise makes sure it ends with a
    /// backslash. The result is cached for the object's lifetime.
    /// </summary>
    public string GlobalParametersPath
    {
        get
        {
            if (string.IsNullOrEmpty(_gpp))
            {
                SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                _gpp = MwPdmApp.PDMSystem().GetGlobalParametersPath();

                if (string.IsNullOrEmpty(_gpp) || string.IsNullOrWhiteSpace(_gpp))
                {
                    // The fallback is used without checking that it exists. It already ends with a
                    // backslash, so both fallback branches skip the separator step.
                    _gpp = @"C:\DaldeRio_Pdm_Server\";
                }
                else if (!Directory.Exists(_gpp))
                {
                    _gpp = @"C:\DaldeRio_Pdm_Server\";
                }
                else if (_gpp.Substring(_gpp.Length - 1) != @"\")
                {
                    _gpp += @"\";
                }

                SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), _gpp);
                SharedCode.Log.WriteInfo("Global Parameters Path [" + _gpp + "]");
            }

            
            return _gpp;
        }
    }

    /// <summary>
    /// Computed once by GetDaldeRioPdmDefaultDirectory. That method never returns an empty string,
    /// so the cache always holds after the first read.
    /// </summary>
    public string DefaultDirectory
    {
        get
        {
            if (_defaultDirectory == "")
            {
                _defaultDirectory = GetDaldeRioPdmDefaultDirectory();
            }
            return _defaultDirectory;
        }
    }


    /// <summary>
    /// Scans all running processes and picks a host application name by a fixed priority:
    /// "DBWorks", then "DBInventor", then "DBSolidEdge", then "DBWorks Standalone" for either
    /// standalone process name. If none is found it returns an empty string. The result is passed
    /// to StartConnection2 by MwPdmApp.
    /// </summary>
    private string GetRunningApplication()
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());

        string retVal = "";

        bool runningSW = false;
        bool runningInv = false;
        bool runningSE = false;
        bool runningDBWAlone = false;
        bool runningDBWAlone64 = false;

        Process[] psC = System.Diagnostics.Process.GetProcesses();
        foreach (Process thisProcess in psC)
        {
            string thisName = thisProcess.ProcessName;

            // Process names have no extension and are compared uppercased, so matching ignores
            // case.
            switch (thisName.ToUpper())
            {
                case "SLDWORKS":
                    runningSW = true;
                    break;
                case "INVENTOR":
                    runningInv = true;
                    break;
                case "EDGE":
                    runningSE = true;
                    break;
                case "DBWALONE64":
                    runningDBWAlone64 = true;
                    break;
                case "DBWALONE":
                    runningDBWAlone = true;
                    break;
                default:
                    break;
            }
        }

        // When several known processes run, the first flag in this chain wins, whatever order the
        // processes were listed in.
        if (runningSW)
        {
            retVal = "DBWorks";
        }
        else if (runningInv)
        {
            retVal = "DBInventor";
        }
        else if (runningSE)
        {
            retVal = "DBSolidEdge";
        }
        else if (runningDBWAlone64)
        {
            retVal = "DBWorks Standalone";
        }
        else if (runningDBWAlone)
        {
            retVal = "DBWorks Standalone";
        }


        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), retVal);
        return retVal;
    }
    /// <summary>
    /// Looks a text key up through the library's message table. It returns an empty string when
    /// there is no connection.
    /// </summary>
    public string LookUp(string val)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), val);
        string _retVal = "";
        if (this.MwPdmApp != null)
        {
            if (this.MwPdmApp.IsConnected())
            {
                _retVal = this.MwPdmApp.Messages().LookUp(val);
            }
        }
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), val + "|" + _retVal);
        return _retVal;
    }
    /// <summary>
    /// Reads dbwapp.par from the global parameters folder on every call, with no caching. It
    /// returns every value whose option name matches opt, ignoring case, in file order. The list is
    /// empty when the file is missing, unreadable or has no match.
    /// </summary>
    public List<string> GetOptionList(string opt)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), opt);
        List<string> retVal = new List<string>();

        String filename = Path.Combine(GlobalParametersPath, "dbwapp.par");
        if (File.Exists(filename))
        {
            // Open the file for reading
            StreamReader sr = null;
            try
            {
                sr = new StreamReader(filename);
            }
            catch (Exception ex)
            {
                SharedCode.Log.WriteError(ex, "Unable to read dbwapp.par file", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                sr = null;
            }

            if (sr != null)
            {
                while (!sr.EndOfStream)
                {
                    string value = sr.ReadLine();

                    if (value.Length > 0)
                    {
                        // Tabs become spaces before trimming, so an option name may be separated
                        // from its value by either character.
                        value = value.Replace("\t", " ");
                        value = value.Trim();

                        if (value.Length > 0)
                        {
                            if (value.Substring(0, 1) != ";")
                            {
                                // Example: "NO_DB_DIRECTORY\tD:\Data" becomes "NO_DB_DIRECTORY
                                // D:\Data". The space at 15 splits it into name "NO_DB_DIRECTORY"
                                // and value "D:\Data". Here the name ends up in the variable
                                // called right and the value in left.
                                int sep = value.IndexOf(" ");
                                // A line with no space after its first character has no value and
                                // is skipped.
                                if (sep > 0)
                                {
                                    string right = value.Substring(0, sep);
                                    string left = value.Substring(sep);

                                    string opt_name = right.Trim();
                                    left = left.Trim();

                                    if (opt_name.ToUpper() == opt.ToUpper())
                                    {
                                        retVal.Add(left);
                                    }
                                }
                            }
                        }
                    }
                }
                sr.Close();
            }

                
        }
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), opt + "|" + retVal.Count.ToString());
        return retVal;
    }
    /// <summary>
    /// Sets a library option by its text name. Failures and missing connections are logged, never
    /// thrown, so callers cannot tell whether the value was applied.
    /// </summary>
    public void SetOption(string opt, string val)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), opt + "|" + val);
        if (this.MwPdmApp != null)
        {
            if (this.MwPdmApp.IsConnected())
            {
                try
                {
                    MwPdmApp.Options().SetOptionByName(opt, val);
                }
                catch (Exception ex)
                {
                    SharedCode.Log.WriteError(ex, "Exception setting option "+opt+": " + val, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
            }
            else
            {
                SharedCode.Log.WriteError("MwPdmApi not connected", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
        }
        else
        {
            SharedCode.Log.WriteError("MwPdmApi is null", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        }
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), opt + "|" + val);
    }
    /// <summary>
    /// Reads an option by name from the library while silent mode is forced to "1", then restores
    /// it. If the library gives an empty value or throws, it falls back to the first matching entry
    /// in dbwapp.par. It returns an empty string when there is no connection.
    /// </summary>
    public string GetOption(string opt)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), opt);
        string retVal = "";

        if (this.MwPdmApp != null)
        {
            if (this.MwPdmApp.IsConnected())
            {
                //temporarily set silent mode
                string silent_mode_state = MwPdmApp.Options().GetOption(MWOption.MWOPT_SILENT_MODE);
                // The previous silent-mode value was captured just above, so the caller's setting
                // is written back after the lookup.
                MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, "1");

                string val = "";
                try
                {
                    val = MwPdmApp.Options().GetOptionByName(opt);
                }
                catch (Exception ex)
                {
                    SharedCode.Log.WriteError(ex, "UNABLE TO GET OPTION FROM API: " + opt + " - PLEASE NOTIFY DALDERIO", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    val = "";
                }

                //reset the silent_mode_state
                MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, silent_mode_state);

                if (val == "")
                {
                    // This error is logged whenever the library returns nothing, even when the
                    // dbwapp.par fallback then supplies a value.
                    SharedCode.Log.WriteError("UNABLE TO GET OPTION FROM API: " + opt + " - PLEASE NOTIFY DALDERIO", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    List<string> opts = GetOptionList(opt);
                    if (opts.Count > 0)
                    {
                        val = opts[0];
                    }
                }

                retVal = val;


            }
        }
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), opt + "|" + retVal);

        return retVal;
    }
    /// <summary>
    /// Splits the DaldeRioPDMVersion environment value into build date, major version and service
    /// pack. Example: "1234 [5 SP2.1]" splits at '[' into "1234 " and "5 SP2.1]". The first part
    /// gives build date 1234. The second loses its ']' and splits on "SP" into "5 " and "2.1",
    /// giving major version 5 and service pack 2.1.
    /// </summary>
    private void SetBuildInfo()
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());

        string val = MwPdmApp.PDMSystem().GetEnvironment("DaldeRioPDMVersion");
        SharedCode.Log.WriteDebug("DaldeRioPDMVersion: " + val, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        string[] vals = val.Split('[');

        if (vals.Length > 0)
        {
            // A failed TryParse leaves the field at 0, which makes the caching properties call
            // this method again on their next read.
            int.TryParse(vals[0].Trim(), out _buildDate);
        }

        if (vals.Length > 1)
        {
            // Uppercasing first lets a lower-case "sp" separator match too.
            string[] vals2 = vals[1].ToUpper().Replace("]", "").Trim().Split(new string[] { "SP" }, StringSplitOptions.None);

            if (vals2.Length > 0)
            {
                int.TryParse(vals2[0].Trim(), out _majorVersion);
            }

            if (vals2.Length > 1)
            {
                // decimal.TryParse uses the current culture, so the decimal separator in the
                // service pack must match the machine's culture.
                decimal.TryParse(vals2[1].Trim(), out _servicePack);
            }
        }

        
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), _buildDate.ToString() + "|" + _majorVersion.ToString() + "|" + _servicePack.ToString());
    }
    /// <summary>
    /// Passes the check straight to the library's access-rights object. There is no null or
    /// connection guard here.
    /// </summary>
    public bool IsCorrectPassword(string userId, string pwd)
    {
        return MwPdmApp.DBWArm().IsCorrectPassword(userId, pwd);
    }
    /// <summary>
    /// Shows the library's file-selection dialog and returns its result as a string, tracing the
    /// inputs and the answer.
    /// </summary>
    public string SelectAFile(string root, string filter, string title)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), root + "|" + filter + "|" + title);
        string retVal = MwPdmApp.UserInterface().SelectFile(root, filter, title);
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), root + "|" + filter + "|" + title + "|" + retVal);
        return retVal;
    }
    /// <summary>
    /// Shows the library's folder-selection dialog and returns the chosen path string.
    /// </summary>
    public string SelectAFolder(string root, string title)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), root + "|" + title);
        string retVal = MwPdmApp.UserInterface().SelectDir(root, title);
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), root + "|" + title + "|" + retVal);
        return retVal;
    }
    /// <summary>
    /// Returns docUid followed by the document ids that the GetUniqueIdFromRelatedDocuments shell
    /// command reports as related. The second parameter is sent as "1" or "0". Any failure of the
    /// command leaves just [docUid].
    /// </summary>
    public List<long> GetLinkedGroup(long docUid ,bool checkStateAndRev)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), docUid.ToString() + "|" + checkStateAndRev.ToString());

        List<long> retVal = new List<long>();
        retVal.Add(docUid);

        // Builds the comma-separated id list only for the closing trace entry.
        StringBuilder sb = new StringBuilder(docUid.ToString());


        ShellResult sr = null;
        string[] p = new string[2];
        p[0] = docUid.ToString();
        if (checkStateAndRev)
        {
            p[1] = "1";
        }
        else
        {
            p[1] = "0";
        }
        SharedCode.Log.WriteDebug("About to run shell command GetUniqueIdFromRelatedDocuments",this.GetType().FullName,MethodBase.GetCurrentMethod().ToString());

        try
        {
            sr = MwPdmApp.CommandShell("GetUniqueIdFromRelatedDocuments", p);
        }
        catch(Exception ex)
        {
            SharedCode.Log.WriteError(ex,"Unable to run shell command GetUniqueIdFromRelatedDocuments",this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            sr = null;
        }

            
        

        if (sr != null)
        {
            if (sr.Ok())
            {
                string docs = sr.Item("@RELATED_DOCUMENTS_UID_LIST");
                if (!string.IsNullOrEmpty(docs) && !string.IsNullOrWhiteSpace(docs))
                {

                    // Example: for docUid 10 and a result of "10,12,15", the output is [10, 12,
                    // 15]. The returned copy of 10 is skipped because the list already starts with
                    // it, while other repeated ids are kept.
                    foreach (string doc in docs.Split(new char[] { ',' }))
                    {
                        long thisDocUid = Convert.ToInt64(doc);
                        if (thisDocUid != docUid)
                        {
                            retVal.Add(thisDocUid);
                            sb.Append("," + doc);
                        }

                    }
                }
                else
                {
                    SharedCode.Log.WriteDebug("No linked documents returned", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
            }
            else
            {
                SharedCode.Log.WriteError("ShellResult is false", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
        }

        

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), docUid.ToString() + "|" + checkStateAndRev.ToString() + "|" + sb.ToString());
        return retVal;



    }

    /// <summary>
    /// Produces a BOM file for DocUid from the given parameter file, first removing any existing
    /// file of that name. It returns false if the old file is still there or the new file was not
    /// created.
    /// </summary>
    public bool CreateExcelBom(long DocUid, string ParFile, string excelFileName)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), DocUid.ToString() + "|" + ParFile + "|" + excelFileName);
        bool retVal = true;
        if (!string.IsNullOrEmpty(excelFileName) && !string.IsNullOrWhiteSpace(excelFileName))
        {
            if (MwPdmApp.File().FileExists(excelFileName))
            {
                bool localFile = false;
                // The delete route depends only on the first letter. A path starting with C or c
                // is deleted with System.IO, and anything else goes through the library's file
                // service.
                if (excelFileName.ToUpper().StartsWith("C"))
                {
                    localFile = true;
                }
                try
                {
                    if (localFile)
                    {
                        File.Delete(excelFileName);
                    }
                    else
                    {
                        MwPdmApp.File().DeleteFile(excelFileName);
                    }
                }
                catch (Exception ex)
                {
                    SharedCode.Log.WriteError(ex, "Unable to delete existing file " + excelFileName, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }



            }
        }


        // Existence is checked again after the delete attempt. A file that survived deletion sends
        // control to the else branch, and generation is skipped.
        if (string.IsNullOrEmpty(excelFileName) || string.IsNullOrWhiteSpace(excelFileName) || !MwPdmApp.File().FileExists(excelFileName))
        {
            string val = "";
            try
            {
                val = MwPdmApp.BOM().ExcelBom(DocUid.ToString(), ParFile, excelFileName);
            }
            catch (Exception ex)
            {
                val = "";
                SharedCode.Log.WriteError(ex, "Unable to create excel bom (" + excelFileName + ") from PAR FILE (" + ParFile + ")", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }

            // Success needs both a non-empty return from ExcelBom and the file being present
            // afterwards. A thrown exception counts as an empty return.
            if (val == "" || !MwPdmApp.File().FileExists(excelFileName))
            {
                retVal = false;
                SharedCode.Log.WriteError("Unable to create excel bom (" + excelFileName + ") from PAR FILE (" + ParFile + ")", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
        }
        else
        {
            SharedCode.Log.WriteError("Unable to delete existing file " + excelFileName, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            retVal = false;
        }
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), DocUid.ToString() + "|" + ParFile + "|" + excelFileName + "|" + retVal.ToString());
        return retVal;
    }


    /// <summary>
    /// Asks the IsRecursiveCheckinApproveOperation shell command whether the current operation is
    /// recursive. It returns true only when the command succeeds and reports exactly "1".
    /// Exceptions and failures give false.
    /// </summary>
    public bool CurrentOperationIsRecursive()
    {
        bool retVal = false;
        string val = "0";
        ShellResult sr = null;
        try
        {
            sr = MwPdmApp.CommandShell("IsRecursiveCheckinApproveOperation");
        }
        catch (Exception ex)
        {
            SharedCode.Log.WriteError(ex, "Unable to run command: IsRecursiveCheckinApproveOperation", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            sr = null;
        }
        if (sr != null)
        {
            if (sr.Ok())
            {
                val = sr.Item("@IS_RECURSIVE_CHECKIN_APPROVE_OPERATION");
            }
        }

        if (val == "1")
        {
            retVal = true;
        }
        return retVal;
    }

    /// <summary>
    /// Loads a query named Working_Set that selects the given document ids from the document table.
    /// Example: ids [3, 7] give "... IN (3, 7)".
    /// </summary>
    public void CreateWorkingSetOnQueryPage(List<long> Docs)
    {
        string sql = "SELECT * FROM " + SharedCode.Localizer.DocTable + " WHERE " + SharedCode.Localizer.UidField + " IN (" + string.Join(", ", Docs) + ")";
        MwPdmApp.Browser().LoadQuery("Working_Set", sql, "", false);
    }

    /// <summary>
    /// Returns any named environment value from the connected system. Other members use the same
    /// route for DSN, UID, PWD and version values.
    /// </summary>
    public string GetEnvironmentVariable(string field)
    {
        return MwPdmApp.PDMSystem().GetEnvironment(field);
    }
    /// <summary>
    /// Sends the ids as one comma-separated argument to the library's CreateWorkingSet command,
    /// with silent mode forced on. Null or empty lists do nothing.
    /// </summary>
    public void CreateWorkingSet(List<long> docUids)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        if (docUids != null)
        {
            if (docUids.Count > 0)
            {
                StringBuilder sb = new StringBuilder("");
                foreach (long docUid in docUids)
                {
                    // The first id is written without a comma. Example: [3, 7] gives "3,7".
                    if (sb.ToString() == "")
                    {
                        sb.Append(docUid.ToString());
                    }
                    else
                    {
                        sb.Append("," + docUid.ToString());
                    }
                }

                //temporarily set silent mode
                string silent_mode_state = MwPdmApp.Options().GetOption(MWOption.MWOPT_SILENT_MODE);
                MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, "1");


                MwPdmApp.Commands().CommandShell(MWCmd.WorkingSet.CreateWorkingSet, new string[] { sb.ToString() });

                //reset the silent_mode_state
                MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, silent_mode_state);
            }

        }
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
    }
    /// <summary>
    /// Recovers document ids from the current working-set query text. It takes the text between the
    /// first '(' and the first ')' and splits it on commas. Parts that do not parse are skipped,
    /// and duplicates are removed in first-seen order.
    /// </summary>
    public List<long> GetCurrentWorkingSet()
    {
        List<long> Docs = new List<long>();
        
        string val = MwPdmApp.WorkingSet().GetCurrentWSQuery();

        int sv = val.IndexOf("(");
        int ev = val.IndexOf(")");

        // A '(' at the very start, or a ')' before the '(', gives an empty list. Example: "x IN
        // (5, 8,5)" yields [5, 8], because long.TryParse accepts the surrounding spaces.
        if (sv > 0 && ev > sv && ev < val.Length)
        {
            string vals = val.Substring(sv + 1, ev - sv - 1);
            if (!string.IsNullOrEmpty(vals) && !string.IsNullOrWhiteSpace(vals))
            {
                foreach (string v in vals.Split(new char[] { ',' }))
                {
                    long docUid;

                    if (long.TryParse(v, out docUid))
                    {
                        if (!Docs.Contains(docUid))
                        {
                            Docs.Add(docUid);
                        }
                    }
                }
            }
        }



        return Docs;

    }
    /// <summary>
    /// Turns any enumerable object into a list of element strings, one entry per element. A
    /// non-enumerable or null object gives an empty list.
    /// </summary>
    private List<string> ConvertObjectToListOfString(object obj)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());

        List<string> retVal = new List<string>();
        
        if (obj != null)
        {
            System.Collections.IEnumerable ie = null;
            try
            {
                // The 'as' cast returns null instead of throwing when obj is not enumerable, so
                // that case skips straight to the empty result.
                ie = obj as System.Collections.IEnumerable;
                
            }
            catch (Exception ex)
            {
                ie = null;
                SharedCode.Log.WriteError(ex, "Exception converting object to IEnumberable", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }

            if (ie != null)
            {
                int y = 1;
                foreach (object element in ie)
                {
                    SharedCode.Log.WriteDebug("Iteration: " + y.ToString(), this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    string thisVal = "";
                    try
                    {
                        // A null element throws here and is stored as an empty string. This keeps
                        // the output length equal to the element count.
                        thisVal = element.ToString();
                    }
                    catch (Exception ex)
                    {
                        thisVal = "";
                        SharedCode.Log.WriteError(ex, "Exception converting element to string", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    }
                    retVal.Add(thisVal);
                    y += 1;
                }
            }
        }
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), retVal.Count.ToString());
        return retVal;
    }
    /// <summary>
    /// Asks the library to requery its database view. Both false results and exceptions are only
    /// logged, and nothing is returned.
    /// </summary>
    public void RefreshBrowser()
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());

        bool success = false;
        try
        {
            success = MwPdmApp.Database().Requery();
        }
        catch(Exception ex)
        {
            success = false;
            SharedCode.Log.WriteError(ex,"Exception running MwPdmApi.Database.Requery", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        }

        if (!success)
        {
            SharedCode.Log.WriteError("Error running MwPdmApi.Database.Requery", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        }


        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
    }
    /// <summary>
    /// Fills server, database, user and password for the main DSN. UID and PWD come straight from
    /// the environment. Server and database come from a file DSN's contents or from the machine
    /// ODBC registry entry. Every out value is assigned on all paths, empty when not found.
    /// </summary>
    public void GetDatabaseConnectionInfo(out string ServerName, out string DatabaseName, out string UserId, out string Pwd)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());


        string dsn = MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionDSN");
        ServerName = "";
        DatabaseName = "";
        UserId = MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionUID");
        Pwd = MwPdmApp.PDMSystem().GetEnvironment("DBWorksConnectionPWD");


        if (!string.IsNullOrEmpty(dsn) && !string.IsNullOrWhiteSpace(dsn))
        {

            // "FILEDSN=" is 8 characters long, so Substring(8) leaves the path of the DSN file.
            if (dsn.ToUpper().StartsWith("FILEDSN="))
            {
                dsn = dsn.Substring(8);
                SharedCode.Log.WriteDebug("File DSN: " + dsn, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                if (File.Exists(dsn))
                {
                    StreamReader sr = null;
                    try
                    {
                        sr = new StreamReader(dsn, System.Text.Encoding.ASCII);
                    }
                    catch (Exception ex)
                    {
                        sr = null;
                        SharedCode.Log.WriteError(ex, "Unable to read dsn file: " + dsn, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    }

                    if (sr != null)
                    {
                        while (!sr.EndOfStream)
                        {
                            string value = sr.ReadLine();

                            if (value.Length > 0)
                            {
                                value = value.Replace("\t", " ");
                                value = value.Trim();

                                if (value.Length > 0)
                                {
                                    // Lines are split at the first '='. Only SERVER and DATABASE
                                    // keys are used, ignoring case, and a later line overrides an
                                    // earlier one with the same key.
                                    int sep = value.IndexOf("=");
                                    if (sep > 0 && sep < value.Length - 1)
                                    {

                                        string left = value.Substring(0, sep).ToUpper();
                                        string right = value.Substring(sep + 1);
                                        switch (left)
                                        {
                                            case "SERVER":
                                                ServerName = right;
                                                break;
                                            case "DATABASE":
                                                DatabaseName = right;
                                                break;
                                            default:
                                                break;
                                        }
                                    }


                                }
                            }

                        }
                        sr.Close();

                        // A missing server or database is only logged. The out parameters stay
                        // empty strings for the caller to handle.
                        if (ServerName == "" || DatabaseName == "")
                        {
                            SharedCode.Log.WriteError("Server and Database not found in file DSN: " + dsn, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                        }
                    }



                }
                else
                {
                    SharedCode.Log.WriteError("File DSN does not exist: " + dsn, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
            }
            else
            {
                SharedCode.Log.WriteDebug("ODBC Connection: " + dsn, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                // A plain DSN name is read from the machine-wide ODBC.INI registry key for that
                // DSN.
                ServerName = SharedCode.General_Library.ReadRegistryValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" + dsn, "Server");
                DatabaseName = SharedCode.General_Library.ReadRegistryValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" + dsn, "Database");

            }
        }

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(),ServerName + "|" + DatabaseName + "|" + UserId + "|****");
    }

    /// <summary>
    /// Checks whether a document could be renamed to newName. It makes the library's Rename call
    /// with the third argument true, the first of the two calls that RenameFile(long, ...) makes.
    /// failReason: 1 blank new name, 2 empty stored path, 3 file missing, 4 target exists, 5 Rename
    /// call not Ok. 0 means success.
    /// </summary>
    public bool CheckRename(long docUid, string newName, out int failReason)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), docUid.ToString() + "|" + newName);
        bool retVal = true;
        failReason = 0;
        if (!string.IsNullOrEmpty(newName) && !string.IsNullOrWhiteSpace(newName))
        {
            string fileName = SharedCode.DBConnection.GetDocumentValue(docUid, SharedCode.Localizer.FileNameField);
            // The directory field and file name are joined directly, so the stored directory must
            // end with a separator for this to be a full path.
            string oldFile = SharedCode.DBConnection.GetDocumentValue(docUid, SharedCode.Localizer.FileDirectoryField) + fileName;

            if (!string.IsNullOrEmpty(oldFile) && !string.IsNullOrWhiteSpace(oldFile))
            {
                if (MwPdmApp.File().FileExists(oldFile))
                {
                    // If the new name equals the current path, ignoring case, nothing is done and
                    // the method reports success with reason 0.
                    if (oldFile.ToUpper() != newName.ToUpper())
                    {
                        if (!MwPdmApp.File().FileExists(newName))
                        {
                            //temporarily set silent mode
                            string silent_mode_state = MwPdmApp.Options().GetOption(MWOption.MWOPT_SILENT_MODE);
                            MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, "1");

                            ShellResult sr = MwPdmApp.Document().Rename(newName, docUid.ToString(), true);
                            if (!sr.Ok())
                            {
                                failReason = 5;
                                retVal = false;
                            }

                            //reset the silent_mode_state
                            MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, silent_mode_state);
                        }
                        else
                        {
                            failReason = 4;
                            retVal = false;
                        }
                    }
                }
                else
                {
                    failReason = 3;
                    retVal = false;
                }
            }
            else
            {
                failReason = 2;
                retVal = false;
            }
        }
        else
        {
            failReason = 1;
            retVal = false;
        }


        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), docUid.ToString() + "|" + newName + "|" + retVal.ToString());
        return retVal;
    }
    /// <summary>
    /// Renames a file through the library, with silent mode on and Windows synchronization
    /// optionally paused around the call. Failure codes match CheckRename: 1 blank new path, 2
    /// blank old path, 3 old missing, 4 new exists, 5 rename failed. Identical paths, ignoring
    /// case, return true and do nothing.
    /// </summary>
    public bool RenameFile(string oldFile, string newFile, bool disableWindowsSync, out int failReason)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), oldFile + "|" + newFile + "|" + disableWindowsSync.ToString());
        bool retVal = true;
        failReason = 0;
        if (!string.IsNullOrEmpty(newFile) && !string.IsNullOrWhiteSpace(newFile))
        {
            if (!string.IsNullOrEmpty(oldFile) && !string.IsNullOrWhiteSpace(oldFile))
            {
                if (MwPdmApp.File().FileExists(oldFile))
                {
                    if (oldFile.ToUpper() != newFile.ToUpper())
                    {
                        if (!MwPdmApp.File().FileExists(newFile))
                        {
                            //temporarily set silent mode
                            string silent_mode_state = MwPdmApp.Options().GetOption(MWOption.MWOPT_SILENT_MODE);
                            MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, "1");

                            if (disableWindowsSync)
                            {
                                // Synchronization is paused only after silent mode is set, and
                                // resumed before silent mode is restored, so the two settings are
                                // undone in reverse order.
                                this.DisableWindowsSynch();
                            }

                            bool isSuccess = true;

                            try
                            {
                                // A thrown exception is treated the same as a false return and
                                // gives reason 5.
                                isSuccess = MwPdmApp.File().FileRename(oldFile, newFile);
                            }
                            catch (Exception e)
                            {
                                SharedCode.Log.WriteError(e, "Unable to run MwPdmApi.File.FileRename", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                                isSuccess = false;
                            }

                            if (!isSuccess)
                            {
                                retVal = false;
                                failReason = 5;
                            }

                            if (disableWindowsSync)
                            {
                                this.EnableWindowsSynch();
                            }


                            //reset the silent_mode_state
                            MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, silent_mode_state);
                        }
                        else
                        {
                            failReason = 4;
                            retVal = false;
                        }
                    }
                }
                else
                {
                    failReason = 3;
                    retVal = false;
                }
            }
            else
            {
                failReason = 2;
                retVal = false;
            }
        }
        else
        {
            failReason = 1;
            retVal = false;
        }


        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), oldFile + "|" + newFile + "|" + disableWindowsSync.ToString() + "|" + retVal.ToString() + "|" + failReason.ToString());
        return retVal;
    }
    /// <summary>
    /// Renames a document found by its uid, building the old path from its stored directory and
    /// file name. It first runs Rename with true, and only if that succeeds runs Rename with false.
    /// Failure of the first call gives reason 5, the second gives reason 6; the other codes match
    /// the string overload.
    /// </summary>
    public bool RenameFile(long docUid, string newName, bool disableWindowsSync, out int failReason)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), docUid.ToString() + "|" + newName + "|" + disableWindowsSync.ToString());
        bool retVal = true;
        failReason = 0;
        if (!string.IsNullOrEmpty(newName) && !string.IsNullOrWhiteSpace(newName))
        {
            string fileName = SharedCode.DBConnection.GetDocumentValue(docUid, SharedCode.Localizer.FileNameField);
            string oldFile = SharedCode.DBConnection.GetDocumentValue(docUid, SharedCode.Localizer.FileDirectoryField) + fileName;

            if (!string.IsNullOrEmpty(oldFile) && !string.IsNullOrWhiteSpace(oldFile))
            {
                if (MwPdmApp.File().FileExists(oldFile))
                {
                    if (oldFile.ToUpper() != newName.ToUpper())
                    {
                        if (!MwPdmApp.File().FileExists(newName))
                        {
                            //temporarily set silent mode
                            string silent_mode_state = MwPdmApp.Options().GetOption(MWOption.MWOPT_SILENT_MODE);
                            MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, "1");

                            if (disableWindowsSync)
                            {
                                this.DisableWindowsSynch();
                            }

                            ShellResult sr1 = MwPdmApp.Document().Rename(newName, docUid.ToString(), true);
                            if (sr1.Ok())
                            {
                                // The same target name and uid are passed again, differing only in
                                // the final flag. This second call runs only after the first
                                // reports Ok.
                                ShellResult sr2 = MwPdmApp.Document().Rename(newName, docUid.ToString(), false);
                                if (!sr2.Ok())
                                {
                                    failReason = 6;
                                    retVal = false;
                                }

                            }
                            else
                            {
                                failReason = 5;
                                retVal = false;
                            }
                            if (disableWindowsSync)
                            {
                                this.EnableWindowsSynch();
                            }


                            //reset the silent_mode_state
                            MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, silent_mode_state);
                        }
                        else
                        {
                            failReason = 4;
                            retVal = false;
                        }
                    }
                }
                else
                {
                    failReason = 3;
                    retVal = false;
                }
            }
            else
            {
                failReason = 2;
                retVal = false;
            }
        }
        else
        {
            failReason = 1;
            retVal = false;
        }


        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), docUid.ToString() + "|" + newName + "|" + disableWindowsSync.ToString() + "|" + retVal.ToString());
        return retVal;
    }

    /// <summary>
    /// Copies a file through the library with the same checks and failure codes as RenameFile.
    /// Silent mode is on during the copy and Windows synchronization is optionally paused. Whether
    /// the copy also acquires the file depends on option OK_ACQUIRE_FILE being "1".
    /// </summary>
    public bool CopyFile(string oldFile, string newFile, bool disableWindowsSync, out int failReason)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), oldFile + "|" + newFile + "|" + disableWindowsSync.ToString());
        bool retVal = true;
        failReason = 0;
        if (!string.IsNullOrEmpty(newFile) && !string.IsNullOrWhiteSpace(newFile))
        {
            if (!string.IsNullOrEmpty(oldFile) && !string.IsNullOrWhiteSpace(oldFile))
            {
                if (MwPdmApp.File().FileExists(oldFile))
                {
                    if (oldFile.ToUpper() != newFile.ToUpper())
                    {
                        if (!MwPdmApp.File().FileExists(newFile))
                        {
                            //temporarily set silent mode
                            string silent_mode_state = MwPdmApp.Options().GetOption(MWOption.MWOPT_SILENT_MODE);
                            MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, "1");

                            if (disableWindowsSync)
                            {
                                this.DisableWindowsSynch();
                            }

                            bool isSuccess = true;

                            bool acquireFile = false;
                            // GetOption runs while silent mode is already "1", so its own
                            // save-and-restore leaves it at "1". The outer restore later returns
                            // the caller's value.
                            if (this.GetOption("OK_ACQUIRE_FILE") == "1")
                            {
                                acquireFile = true;
                            }

                            try
                            {
                                isSuccess = MwPdmApp.File().FileCopy(oldFile, newFile, true, acquireFile);
                            }
                            catch (Exception e)
                            {
                                SharedCode.Log.WriteError(e, "Unable to run MwPdmApi.File.FileCopy", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                                isSuccess = false;
                            }

                            if (!isSuccess)
                            {
                                retVal = false;
                                failReason = 5;
                            }

                            if (disableWindowsSync)
                            {
                                this.EnableWindowsSynch();
                            }


                            //reset the silent_mode_state
                            MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, silent_mode_state);
                        }
                        else
                        {
                            failReason = 4;
                            retVal = false;
                        }
                    }
                }
                else
                {
                    failReason = 3;
                    retVal = false;
                }
            }
            else
            {
                failReason = 2;
                retVal = false;
            }
        }
        else
        {
            failReason = 1;
            retVal = false;
        }


        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), oldFile + "|" + newFile + "|" + disableWindowsSync.ToString() + "|" + retVal.ToString() + "|" + failReason.ToString());
        return retVal;
    }
    /// <summary>
    /// Deletes a file through the library when it exists, with silent mode on and synchronization
    /// optionally paused. It returns true for a blank name or a missing file, and false only when
    /// the delete call throws.
    /// </summary>
    public bool DeleteFile(string fullFileName, bool disableWindowsSync)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), fullFileName + "|" + disableWindowsSync.ToString());
        bool retVal = true;

        if (!string.IsNullOrEmpty(fullFileName) && !string.IsNullOrWhiteSpace(fullFileName))
        {
            bool fileExists = MwPdmApp.File().FileExists(fullFileName);
            if (fileExists)
            {
                //temporarily set silent mode
                string silent_mode_state = MwPdmApp.Options().GetOption(MWOption.MWOPT_SILENT_MODE);
                MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, "1");

                if (disableWindowsSync)
                {
                    this.DisableWindowsSynch();
                }

                bool isSuccess = true;

                try
                {
                    MwPdmApp.File().DeleteFile(fullFileName);
                }
                catch (Exception e)
                {
                    SharedCode.Log.WriteError(e, "Unable to run MwPdmApi.File.DeleteFile", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    isSuccess = false;
                }

                if (!isSuccess)
                {
                    retVal = false;
                }

                if (disableWindowsSync)
                {
                    this.EnableWindowsSynch();
                }


                //reset the silent_mode_state
                MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, silent_mode_state);
            }
        }





        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), fullFileName + "|" + disableWindowsSync.ToString() + "|" + retVal.ToString());
        return retVal;
    }
    /// <summary>
    /// Sends "1" to the NoRequery shell command. Pair it with EnableBrowserRefresh, which sends
    /// "0", to turn requery back on.
    /// </summary>
    public void DisableBrowserRefresh()
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());

        string[] p = new string[1];
        p[0] = "1";

        MwPdmApp.CommandShell("NoRequery", p);

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
    }
    /// <summary>
    /// Counterpart of DisableBrowserRefresh: it sends "0" to NoRequery. The result of the shell
    /// command is ignored.
    /// </summary>
    public void EnableBrowserRefresh()
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());

        string[] p = new string[1];
        p[0] = "0";

        MwPdmApp.CommandShell("NoRequery", p);

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
    }
    /// <summary>
    /// Sends "1" to the synchronization shell command. The file operations here call this after
    /// their library call when asked to pause synchronization.
    /// </summary>
    public void EnableWindowsSynch()
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());

        string[] p = new string[1];
        p[0] = "1";

        MwPdmApp.CommandShell("EnableDisableDBWAclServerWindowsExplorerSynchronization", p);

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
    }
    /// <summary>
    /// Sends "0" to the synchronization shell command. Callers are expected to call
    /// EnableWindowsSynch afterwards, as the rename, copy and delete methods do.
    /// </summary>
    public void DisableWindowsSynch()
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());

        string[] p = new string[1];
        p[0] = "0";

        MwPdmApp.CommandShell("EnableDisableDBWAclServerWindowsExplorerSynchronization", p);

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
    }
    /// <summary>
    /// Asks the library, not System.IO, whether the file exists. This is the same check the rename,
    /// copy and delete methods rely on.
    /// </summary>
    public bool FileExists(string fullFileName)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), fullFileName);
        bool retVal = MwPdmApp.File().FileExists(fullFileName);
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), fullFileName + "|" + retVal.ToString());
        return retVal;
    }
    internal bool FolderExists(string folder)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), folder);
        bool retVal = MwPdmApp.File().FolderExists(folder);
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), folder + "|" + retVal.ToString());
        return retVal;
    }
    /// <summary>
    /// Returns true at once when the folder exists. Otherwise it creates it through the library
    /// with silent mode on and returns the library's result.
    /// </summary>
    internal bool CreateFolder(string folder)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), folder);
        bool retVal = this.FolderExists(folder);
        if (!retVal)
        {
            //temporarily set silent mode
            string silent_mode_state = MwPdmApp.Options().GetOption(MWOption.MWOPT_SILENT_MODE);
            MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, "1");

            retVal = MwPdmApp.File().CreateDir(folder, false);

            //reset the silent_mode_state
            MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, silent_mode_state);
        }
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), folder + "|" + retVal.ToString());
        return retVal;
    }
    /// <summary>
    /// Deletes the file without checking that it exists and without catching exceptions. Silent
    /// mode is restored only if DeleteFile returns normally.
    /// </summary>
    internal void DeleteFile(string file)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), file);

        string silent_mode_state = MwPdmApp.Options().GetOption(MWOption.MWOPT_SILENT_MODE);
        MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, "1");

        MwPdmApp.File().DeleteFile(file);

        MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, silent_mode_state);
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), file);
    }
    /// <summary>
    /// Copies through the library with both trailing flags set to true, whatever OK_ACQUIRE_FILE
    /// says, unlike CopyFile.
    /// </summary>
    internal bool CopyFileUsingDbwAclServer(string origFile, string newFile)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), origFile + "|" + newFile);

        string silent_mode_state = MwPdmApp.Options().GetOption(MWOption.MWOPT_SILENT_MODE);
        MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, "1");

        bool retVal =  MwPdmApp.File().FileCopy(origFile, newFile, true, true);

        MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, silent_mode_state);

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), origFile + "|" + newFile + "|" + retVal.ToString());
        return retVal;
    }
    /// <summary>
    /// Gets the library's hidden-file list for a document and extension, and converts it to
    /// strings. An exception or null result gives an empty list.
    /// </summary>
    public List<string> GetHiddenFiles(long uid, string ext)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), uid.ToString() + "|" + ext);

        List<string> retVal = new List<string>();

        object obj = null;

        try
        {
            obj = MwPdmApp.Document().GetHiddenFilesList(uid.ToString(), ext);
        }
        catch (Exception ex)
        {
            obj = null;
            SharedCode.Log.WriteError(ex, "Unable to get hidden file list from MwPdmApi", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        }

        if (obj != null)
        {
            SharedCode.Log.WriteDebug("Result is not null", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            retVal = ConvertObjectToListOfString(obj);
        }

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), uid.ToString() + "|" + ext + "|" + retVal.Count.ToString());
        return retVal;
    }
    /// <summary>
    /// Looks up a key from dbwconn.par. Keys were stored uppercased, so callers must pass the key
    /// in upper case to match. A missing key returns an empty string.
    /// </summary>
    public string GetDBWConnValue(string key)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), key);

        string retVal = "";

        if (this.DbwConnDictionary.ContainsKey(key))
        {
            retVal = this.DbwConnDictionary[key];
        }

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), key + "|" + retVal);

        return retVal;
    }
    /// <summary>
    /// Sets the file's read-only flag through the library, with no existence check.
    /// </summary>
    internal void SetReadOnlyFlag(string file)
    {
        MwPdmApp.File().SetReadOnlyFlag(file);
    }
    /// <summary>
    /// Clears the file's read-only flag through the library, the counterpart of SetReadOnlyFlag.
    /// </summary>
    internal void RemoveReadOnlyFlag(string file)
    {
        MwPdmApp.File().RemoveReadOnlyFlag(file);
    }
    /// <summary>
    /// Reports the library's read-only flag check for the given path.
    /// </summary>
    internal bool IsFileReadOnlyFlagSet(string file)
    {
        return MwPdmApp.File().CheckReadOnlyFlag(file);
    }
    /// <summary>
    /// Delegates to the library's FileUnLock for the given path.
    /// </summary>
    internal void SetDbwAclServerReadOnly(string file)
    {
        MwPdmApp.File().FileUnLock(file);
    }
    /// <summary>
    /// Delegates to the library's FileLock with an empty second argument.
    /// </summary>
    internal void SetDbwAclServerWrite(string file)
    {
        MwPdmApp.File().FileLock(file, "");
    }

    /// <summary>
    /// Runs a named shell command with silent mode on and reports success as a boolean. For each
    /// name in valsToReturn it copies the non-blank result items into retVals. retVals is always a
    /// new dictionary, empty on failure.
    /// </summary>
    public bool CallCommandShell(string cmd, string[] parameters, string[] valsToReturn, out Dictionary<string,string> retVals)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), cmd.ToString());
        bool retVal = true;
        retVals = new Dictionary<string, string>();
        StringBuilder sParms = new StringBuilder("");
        // The parameters are joined with '|' only for the debug log. The command itself receives
        // the original array.
        foreach (string p in parameters)
        {
            if (sParms.ToString() == "")
            {
                sParms.Append(p);
            }
            else
            {
                sParms.Append("|" + p);
            }
        }

        SharedCode.Log.WriteDebug("About to call DBWShell command '" + cmd + "' with Parameters: " + sParms.ToString());

        string silent_mode_state = MwPdmApp.Options().GetOption(MWOption.MWOPT_SILENT_MODE);
        MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, "1");

        ShellResult sr = null;
        try
        {
            sr = MwPdmApp.CommandShell(cmd, parameters);
        }
        catch(Exception ex)
        {
            // An exception leaves sr null and sets false at once, so the later checks are skipped
            // and retVals stays empty.
            retVal = false;
            SharedCode.Log.WriteError(ex, "Exception running DBWShell command " + cmd, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        }

        //reset the silent_mode_state
        MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, silent_mode_state);

        if (retVal)
        { 
            if (sr != null)
            {
                if (!sr.Ok())
                {
                    retVal = false;
                    SharedCode.Log.WriteError("DBWShell command " + cmd + " returned false", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
            
            
                // Requested values are still collected when the command reported not Ok, so a
                // false return can come with partial results.
                if (valsToReturn != null)
                {
                    if (valsToReturn.Length > 0)
                    {
                        foreach (string valR in valsToReturn)
                        {
                            string val = sr.Item(valR);
                            // Blank items are left out rather than stored as empty strings, and a
                            // name repeated in valsToReturn is added once. Callers should test
                            // with ContainsKey.
                            if (!string.IsNullOrEmpty(val) && !string.IsNullOrWhiteSpace(val))
                            {
                                if (!retVals.ContainsKey(valR))
                                {
                                    retVals.Add(valR, val);
                                }   
                            }
                        }
                    }
                }
            }
            else
            {
                retVal = false;
                SharedCode.Log.WriteError("DBWShell command " + cmd + " returned nothing", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
        }

            

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), cmd.ToString());
        return retVal;

    }
    /// <summary>
    /// Convenience overload that requests no result values and discards the empty dictionary.
    /// </summary>
    public bool CallCommandShell(string cmd, params string[] parameters)
    {
        Dictionary<string, string> retVals;
        return this.CallCommandShell(cmd, parameters, null,out retVals);
    }
    /// <summary>
    /// Freezes a document that is currently in the released state. Success is judged by reading the
    /// state again after the EditFreezeDoc command: it must now equal the obsolete state, compared
    /// ignoring case.
    /// </summary>
    public bool FreezeThis(long docUid)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), docUid.ToString());

        bool retVal = true;
        string curState = SharedCode.DBConnection.GetDocumentValue(docUid, SharedCode.Localizer.StateField);

        // Any other current state stops the method before the command is sent. The method then
        // returns false and only logs.
        if (curState.ToUpper() != SharedCode.Localizer.ReleasedState.ToUpper())
        {
           retVal = false;
           SharedCode.Log.WriteError("Cannot freeze when state is not RELEASED: " + curState, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        }
        if (retVal)
        {
            string[] parms = new string[1];
            parms[0] = docUid.ToString();
            //temporarily set silent mode
            string silent_mode_state = MwPdmApp.Options().GetOption(MWOption.MWOPT_SILENT_MODE);
            MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, "1");
            MwPdmApp.Commands().CommandShell(MWCmd.Revision.EditFreezeDoc, parms);
            //reset the silent_mode_state
            MwPdmApp.Options().SetOption(MWOption.MWOPT_SILENT_MODE, silent_mode_state);

            curState = SharedCode.DBConnection.GetDocumentValue(docUid, SharedCode.Localizer.StateField);
            if (curState.ToUpper() != SharedCode.Localizer.ObsoleteState.ToUpper())
            {
                retVal = false;
                SharedCode.Log.WriteError("Freeze command failed", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
           


        }

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), docUid.ToString() + "|" + retVal.ToString());

        return retVal;

    }

    /// <summary>
    /// Picks a default folder. In directory-only mode (option ONLY_DB_DIRECTORIES_MODE is "1") it
    /// uses the first NO_DB_DIRECTORY entry. Otherwise it asks the database for the most common
    /// top-level folder prefix. If both give nothing it returns C:\Temp.
    /// </summary>
    private string GetDaldeRioPdmDefaultDirectory()
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        string retVal = "";

        //is this using NO_DB_DIRECTORIES mode?
        if (SharedCode.MyMwPdmApi.GetOption("ONLY_DB_DIRECTORIES_MODE") == "1")
        {
            // Option reads here go through SharedCode.MyMwPdmApi, not through this instance.
            List<string> dirs = SharedCode.MyMwPdmApi.GetOptionList("NO_DB_DIRECTORY");
            if (dirs.Count > 0)
            {
                retVal = dirs[0];
            }
        }

        // The query, written for SQL Server, groups document directories by a shortened prefix and
        // counts them. For drive paths, a path with one backslash counts as itself. With two
        // backslashes it is cut after the second, and with more it is cut after the third.
        // Example: "C:\Data\Proj\Sub\" counts under "C:\Data\Proj\".
        if (retVal == "")
        {

            //for SQL_SERVER
            string sql = "SELECT " + SharedCode.Localizer.FileDirectoryField + " AS TOPLVL, COUNT(" + SharedCode.Localizer.FileDirectoryField + ") AS QTY " +
                "FROM " + SharedCode.Localizer.DocTable + " WHERE " + SharedCode.Localizer.FileDirectoryField + " LIKE '[A-Z]:\\%' " +
                "AND (LEN(" + SharedCode.Localizer.FileDirectoryField + ") - LEN(REPLACE(" + SharedCode.Localizer.FileDirectoryField + ", '\\', ''))) = 1 GROUP BY " +
                SharedCode.Localizer.FileDirectoryField + " UNION SELECT LEFT(" + SharedCode.Localizer.FileDirectoryField + ", charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", (charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ",1))+1))" +
                " AS TOPLVL, COUNT(LEFT(" + SharedCode.Localizer.FileDirectoryField + ", charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", (charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ",1))+1))) AS QTY" +
                " FROM " + SharedCode.Localizer.DocTable + " WHERE " + SharedCode.Localizer.FileDirectoryField + " LIKE '[A-Z]:\\%' AND (LEN(" + SharedCode.Localizer.FileDirectoryField + ") - " +
                "LEN(REPLACE(" + SharedCode.Localizer.FileDirectoryField + ", '\\', ''))) = 2 GROUP BY LEFT(" + SharedCode.Localizer.FileDirectoryField + ", charindex('\\',"+SharedCode.Localizer.FileDirectoryField+", (charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ",1))+1))" +
                " UNION SELECT LEFT(" + SharedCode.Localizer.FileDirectoryField + ", charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", (charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ",1))+1)+1))" +
                " AS TOPLVL, COUNT(LEFT(" + SharedCode.Localizer.FileDirectoryField + ", charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", (charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ",1))+1)+1))) AS QTY" +
                " FROM " + SharedCode.Localizer.DocTable + " WHERE " + SharedCode.Localizer.FileDirectoryField + " LIKE '[A-Z]:\\%' AND (LEN(" + SharedCode.Localizer.FileDirectoryField + ") - " +
                "LEN(REPLACE(" + SharedCode.Localizer.FileDirectoryField + ", '\\', ''))) > 2 GROUP BY LEFT(" + SharedCode.Localizer.FileDirectoryField + ", charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", (charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ",1))+1)+1))" +
                " UNION SELECT " + SharedCode.Localizer.FileDirectoryField + " AS TOPLVL, COUNT(" + SharedCode.Localizer.FileDirectoryField + ") AS QTY" +
                " FROM " + SharedCode.Localizer.DocTable + " WHERE " + SharedCode.Localizer.FileDirectoryField + " LIKE '\\\\%' AND " +
                "(LEN(" + SharedCode.Localizer.FileDirectoryField + ") - LEN(REPLACE(" + SharedCode.Localizer.FileDirectoryField + ", '\\', ''))) = 3" +
                " GROUP BY " + SharedCode.Localizer.FileDirectoryField + " UNION SELECT LEFT(" + SharedCode.Localizer.FileDirectoryField + ",charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", (charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", 3))+1))" +
                " AS TOPLVL, COUNT(LEFT(" + SharedCode.Localizer.FileDirectoryField + ", charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", (charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", 3))+1))) AS QTY" +
                " FROM " + SharedCode.Localizer.DocTable + " WHERE " + SharedCode.Localizer.FileDirectoryField + " LIKE '\\\\%' AND (LEN(" + SharedCode.Localizer.FileDirectoryField + ") -" +
                " LEN(REPLACE(" + SharedCode.Localizer.FileDirectoryField + ", '\\', ''))) = 4 GROUP BY LEFT(" + SharedCode.Localizer.FileDirectoryField + ", charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", (charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", 3))+1))" +
                " UNION SELECT LEFT(" + SharedCode.Localizer.FileDirectoryField + ", CHARINDEX('\\'," + SharedCode.Localizer.FileDirectoryField + ", charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", (charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", 3))+1)+1))" +
                " AS TOPLVL, COUNT(LEFT(" + SharedCode.Localizer.FileDirectoryField + ", CHARINDEX('\\'," + SharedCode.Localizer.FileDirectoryField + ", charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", (charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", 3))+1)+1))) AS QTY" +
                " FROM " + SharedCode.Localizer.DocTable + " WHERE " + SharedCode.Localizer.FileDirectoryField + " LIKE '\\\\%' AND (LEN(" + SharedCode.Localizer.FileDirectoryField + ") - " +
                "LEN(REPLACE(" + SharedCode.Localizer.FileDirectoryField + ", '\\', ''))) > 4 GROUP BY LEFT(" + SharedCode.Localizer.FileDirectoryField + ", CHARINDEX('\\'," + SharedCode.Localizer.FileDirectoryField + ", charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", (charindex('\\'," + SharedCode.Localizer.FileDirectoryField + ", 3))+1)+1))" +
                " ORDER BY QTY DESC";

            // UNC paths (starting with \\) are grouped the same way one level deeper: 3
            // backslashes count as themselves, 4 are cut after the fourth, and more are cut after
            // the fifth. All groups are merged by UNION and sorted by count, highest first. This
            // method uses whatever GetValue returns for that result.
            retVal = SharedCode.DBConnection.GetValue(sql);
        }

        if (retVal == "")
        {
            // The fallback keeps the result non-empty, which DefaultDirectory relies on to cache
            // it.
            retVal = "C:\\Temp";
        }

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), retVal);
        return retVal;

        
    }
    /// <summary>
    /// Returns the library's current selection as a single string, exactly as given.
    /// </summary>
    public string GetSelection()
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());

        string retVal = MwPdmApp.Selection().GetSelection();

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(),retVal);

        return retVal;
       
    }
    /// <summary>
    /// Runs the AddProjectToSelection shell command with the project id passed as an object. The
    /// outcome is only logged, so callers get no success signal.
    /// </summary>
    public void AddProjectToSelection(long PrjUid)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), PrjUid.ToString());
       
        ShellResult sr = null;
        try
        {
            sr = MwPdmApp.CommandShell("AddProjectToSelection", new object[] { PrjUid });
        }
        catch(Exception ex)
        {
            SharedCode.Log.WriteError(ex, "Exception running DBWShell command AddProjectToSelection",this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        }

        if (sr == null)
        {
            SharedCode.Log.WriteError("Error running DBWShell command AddProjectToSelection - shell result is null", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        }
        else
        {
            SharedCode.Log.WriteDebug("Shell result is NOT null");
            if (!sr.Ok())
            {
                SharedCode.Log.WriteError("Error running DBWShell command AddProjectToSelection - shell result is false", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
            else
            {
                SharedCode.Log.WriteDebug("Shell result is true!");
            }
        }

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), PrjUid.ToString());

        
    }

    /// <summary>
    /// Asks the access-rights object whether a feature key is denied. An exception is logged and
    /// gives false, so the feature is treated as allowed.
    /// </summary>
    public bool IsDbWarmDeniedFeature(string key)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), key);
        bool retVal = false;
        try
        {
            retVal = this.MwPdmApp.DBWArm().IsDeniedFeature(key);
        }
        catch (Exception ex)
        {
            SharedCode.Log.WriteError(ex, "Unable to determine if denied feature: " + key, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        }
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), key + "|" + retVal.ToString());
        return retVal;
    }

    /// <summary>
    /// Returns the library's session id with no connection guard.
    /// </summary>
    public int GetSessionId()
    {
        return MwPdmApp.PDMSystem().GetSessionId();
    }



    /// <summary>
    /// Opens a document's file in the CAD system, saves it as PDF to newFullFileName and closes it.
    /// iError: 1 file missing (false), 2 open failed (false), 3 save failed. Code 3 leaves the
    /// return value true, so callers must check iError as well.
    /// </summary>
    public bool CadSaveAsPdf(long docUid, string newFullFileName, out int iError)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), docUid.ToString() + "|" + newFullFileName);

        bool retVal = true;
        iError = 0;

        string folder = SharedCode.DBConnection.GetDocumentValue(docUid, SharedCode.Localizer.FileDirectoryField);
        string fileName = SharedCode.DBConnection.GetDocumentValue(docUid, SharedCode.Localizer.FileNameField);
        // Unlike the rename methods, this joins directory and name with Path.Combine, which adds a
        // separator when needed.
        string fullFileName = Path.Combine(folder, fileName);

        string docType = SharedCode.DBConnection.GetDocumentValue(docUid, SharedCode.Localizer.TField);


        // Existence is checked with System.IO against the local file system, not through the
        // library.
        if (File.Exists(fullFileName))
        {
            // These three options are saved by name so they can be written back after the open and
            // save, whichever branch runs.
            string v1 = this.GetOption("OPEN_IN_VIEW_ONLY_IF_RELEASED");
            string v2 = this.GetOption("OPEN_IN_VIEW_ONLY_IF_FROZEN");
            string v3 = this.GetOption("SILENT_MODE");

            this.SetOption("OPEN_IN_VIEW_ONLY_IF_RELEASED", "0");
            this.SetOption("OPEN_IN_VIEW_ONLY_IF_FROZEN", "0");
            this.SetOption("SILENT_MODE", "1");

            try
            {
                MwPdmApp.CADSystem().Open(fullFileName);

            }
            catch(Exception ex)
            {
                iError = 2;
                retVal = false;
                SharedCode.Log.WriteError(ex, "Unable to open file: " + fullFileName, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }

            if (retVal)
            {
                // A document type of "D" runs SaveAsPDF with the last flag false. Every other type
                // sets it to true, and the other flags are the same.
                if (docType.ToUpper() == "D")
                {
                    try
                    {
                        MwPdmApp.CADSystem().SaveAsPDF(newFullFileName, true, false, true, true, false, false, false);
                    }
                    catch (Exception ex)
                    {
                        iError = 3;
                        SharedCode.Log.WriteError(ex, "Unable to save as PDF: " + fullFileName, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    }

                }
                else
                {
                    try
                    {
                        MwPdmApp.CADSystem().SaveAsPDF(newFullFileName, true, false, true, true, false, false, true);
                    }
                    catch (Exception ex)
                    {
                        iError = 3;
                        SharedCode.Log.WriteError(ex, "Unable to save as PDF: " + fullFileName, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    }
                }
                

                // Close is attempted only after a successful open, and any failure is logged
                // without changing the result.
                try
                {
                    MwPdmApp.CADSystem().Close();
                }
                catch (Exception ex)
                {
                    SharedCode.Log.WriteError(ex, "Unable to close file: " + fullFileName, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
            }

            

            // The saved option values are written back even when the open failed, so the options
            // end as they were.
            this.SetOption("OPEN_IN_VIEW_ONLY_IF_RELEASED", v1);
            this.SetOption("OPEN_IN_VIEW_ONLY_IF_FROZEN", v2);
            this.SetOption("SILENT_MODE", v3);
        }
        else
        {
            retVal = false;
            iError = 1;
        }

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), docUid.ToString() + "|" + newFullFileName + "|" + retVal.ToString() + "|" + iError.ToString());
        return retVal;
    }

    /// <summary>
    /// Asks the CAD system to save document DocUid in the format named by the target file's
    /// extension. It returns the shell result's Ok, or false when the call throws.
    /// </summary>
    public bool SaveAsByUniqueId(long DocUid, string newFullFileName)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), DocUid.ToString() + "|" + newFullFileName);

        bool retVal = true;

        string newExt = System.IO.Path.GetExtension(newFullFileName);
        // Path.GetExtension includes the dot, so it is removed. Example: "x.pdf" gives "pdf", and
        // a name without an extension gives an empty string.
        if (newExt.StartsWith("."))
        {
            newExt = newExt.Substring(1);
        }
        ShellResult sr = null;
        try
        {
            // The path is passed by ref, so the closing trace logs the value as it stands after
            // the call.
            sr = MwPdmApp.CADSystem().SaveAsByUniqueId(DocUid.ToString(), newExt, false,ref newFullFileName);
        }
        catch(Exception ex)
        {
            sr = null;
            SharedCode.Log.WriteError(ex, "Unable to execute SaveAsByUniqueId",this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        }
        
       if (sr != null)
        {
            retVal = sr.Ok();
        }
        else
        {
            retVal = false;
        }


       
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), DocUid.ToString() + "|" + newFullFileName + "|" + retVal.ToString());


        return retVal;


    }

    /// <summary>
    /// Like GetDaldeRioPdmDefaultDirectory, it reads the directory-only option first, but it calls
    /// this instance instead of SharedCode.MyMwPdmApi and is not cached.
    /// </summary>
    public string GetDefaultDirectory()
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        string retVal = "";

        //is this using NO_DB_DIRECTORIES mode?
        if (this.GetOption("ONLY_DB_DIRECTORIES_MODE") == "1")
        {
            List<string> dirs = GetOptionList("NO_DB_DIRECTORY");
            if (dirs.Count > 0)
            {
                retVal = dirs[0];
            }
        }
        else
        {
            // Outside directory-only mode this uses the directory of the most recently created
            // document, not the most common one as in GetDaldeRioPdmDefaultDirectory.
            string sql = "SELECT TOP 1 " + SharedCode.Localizer.FileDirectoryField + " FROM " + SharedCode.Localizer.DocTable + " ORDER BY " + SharedCode.Localizer.CreationDateField + " DESC";
            retVal = SharedCode.DBConnection.GetValue(sql);
        }
        if (retVal == "")
        {
            // Either branch may yield nothing, for example an empty option list or an empty table,
            // so a fixed fallback keeps the result non-empty.
            retVal = "C:\\TEMP";
        }

        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), retVal);
        return retVal;


    }
    /// <summary>
    /// Works out the first revision label. With option USE_CUSTOMIZED_SCRIPT_ON_NEW_REVISION set to
    /// "1", it reads ADV_REVISION.PAR from PAR_DIR. Otherwise it reads Revision.LST from LST_DIR,
    /// and without that file uses the numbers 1 to 200. The result starts at "00" and is replaced
    /// only when a list supplies a first entry.
    /// </summary>
    private string GetVeryFirstRevision()
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());

        string retVal = "00";
      
        if (this.GetOption("USE_CUSTOMIZED_SCRIPT_ON_NEW_REVISION") == "1")
        {
            string adv_rev_file = Path.Combine(this.GetOption("PAR_DIR"), "ADV_REVISION.PAR");
            if (File.Exists(adv_rev_file))
            {
                bool rev_a = false;
                bool rev_b = false;
                bool rev_c = false;
                List<string> revListA = new List<string>();
                List<string> revListB = new List<string>();
                List<string> revListC = new List<string>();


                try
                {
                    using (StreamReader sr = new StreamReader(adv_rev_file, System.Text.Encoding.ASCII))
                    {
                        while (!sr.EndOfStream)
                        {
                            string value = sr.ReadLine();

                            if (value.Length > 0)
                            {
                                value = value.Replace("\t", " ");
                                value = value.Trim();

                                if (value.Length > 0)
                                {
                                    if (!value.StartsWith(";"))
                                    {
                                        // Lines are split at the first '='. Keys are compared
                                        // uppercased, and the value keeps any spaces around it.
                                        int sep = value.IndexOf("=");
                                        if (sep > 0 && sep < value.Length - 1)
                                        {

                                            string left = value.Substring(0, sep);
                                            string right = value.Substring(sep + 1);
                                            string opt = left.ToUpper();

                                            switch (opt)
                                            {
                                                case "REV_PHASE_A":
                                                    // bool.Parse accepts "true" or "false" in any case.
                                                    // Any other value throws, which ends the read
                                                    // through the catch below, keeping the flags and
                                                    // lists read so far.
                                                    rev_a = bool.Parse(right);
                                                    break;

                                                case "REV_PHASE_B":
                                                    rev_b = bool.Parse(right);
                                                    break;

                                                case "REV_PHASE_C":
                                                    rev_c = bool.Parse(right);
                                                    break;

                                                case "REVISIONLISTA":
                                                    // List entries are uppercased and deduplicated in
                                                    // file order but not trimmed. Example: "A, B,A"
                                                    // gives ["A", " B"].
                                                    string[] valsA = right.Split(new char[] { ',' });
                                                    for (int i = 0; i < valsA.Length; i++)
                                                    {
                                                        string v = valsA[i];
                                                        if (!revListA.Contains(v.ToUpper()))
                                                        {
                                                            revListA.Add(v.ToUpper());
                                                        }
                                                    }
                                                    break;

                                                case "REVISIONLISTB":
                                                    string[] valsB = right.Split(new char[] { ',' });
                                                    for (int i = 0; i < valsB.Length; i++)
                                                    {
                                                        string v = valsB[i];
                                                        if (!revListB.Contains(v.ToUpper()))
                                                        {
                                                            revListB.Add(v.ToUpper());
                                                        }
                                                    }
                                                    break;

                                                case "REVISIONLISTC":
                                                    string[] valsC = right.Split(new char[] { ',' });
                                                    for (int i = 0; i < valsC.Length; i++)
                                                    {
                                                        string v = valsC[i];
                                                        if (!revListC.Contains(v.ToUpper()))
                                                        {
                                                            revListC.Add(v.ToUpper());
                                                        }
                                                    }
                                                    break;

                                                default:
                                                    break;
                                            }

                                        }
                                    }
                                }
                            }

                        }
                        sr.Close();
                    }
                }
                catch (Exception ex)
                {
                    SharedCode.Log.WriteError(ex, "ERROR! Unable to read revision schema file!: " + adv_rev_file);
                }

                // Phases are checked in A, B, C order. The first phase that is enabled and has a
                // non-empty list supplies its first entry.
                if (rev_a && revListA.Count > 0)
                {
                    retVal = revListA[0];
                }
                else if (rev_b && revListB.Count > 0)
                {
                    retVal = revListB[0];
                }
                else if (rev_c && revListC.Count > 0)
                {
                    retVal = revListC[0];
                }

            }
            else
            {
                SharedCode.Log.WriteError("ERROR! Unable to locate revision schema file!: " + adv_rev_file);
            }

        }
        else
        {
            // Option LST_DIR names the folder. Each non-comment, trimmed line of Revision.LST is
            // one revision label, kept in file order with exact-match duplicates removed.
            string rev_file = Path.Combine(this.GetOption("LST_DIR"), "Revision.LST");
            List<string> vals = new List<string>();

            if (File.Exists(rev_file))
            {
                try
                {
                    using (StreamReader sr = new StreamReader(rev_file, System.Text.Encoding.ASCII))
                    {
                        while (!sr.EndOfStream)
                        {
                            string value = sr.ReadLine();

                            if (value.Length > 0)
                            {
                                value = value.Replace("\t", " ");
                                value = value.Trim();

                                if (value.Length > 0)
                                {
                                    if (!value.StartsWith(";"))
                                    {
                                        if (!vals.Contains(value))
                                        {
                                            vals.Add(value);
                                        }
                                    }
                                }
                            }

                        }
                        sr.Close();

                        
                        if (vals.Count > 0)
                        {
                            
                            // A single entry is widened into a sequence. An integer n gets n+1
                            // through n+199 appended, so "1" becomes "1" to "200". The letter "A"
                            // gets B to Z and then AA to DZ. Any other single value is logged as
                            // unrecognized.
                            if (vals.Count == 1)
                            {
                                int vval;
                                if (int.TryParse(vals[0],out vval))
                                {
                                    for (int i = vval + 1; i < vval + 200; i++)
                                    {
                                        vals.Add(i.ToString());
                                    }
                                }
                                else
                                {
                                    if (vals[0].ToUpper() == "A")
                                    {
                                        vals.Add("B"); ;
                                        vals.Add("C"); ;
                                        vals.Add("D"); ;
                                        vals.Add("E"); ;
                                        vals.Add("F"); ;
                                        vals.Add("G"); ;
                                        vals.Add("H"); ;
                                        vals.Add("I"); ;
                                        vals.Add("J"); ;
                                        vals.Add("K"); ;
                                        vals.Add("L"); ;
                                        vals.Add("M"); ;
                                        vals.Add("N"); ;
                                        vals.Add("O"); ;
                                        vals.Add("P"); ;
                                        vals.Add("Q"); ;
                                        vals.Add("R"); ;
                                        vals.Add("S"); ;
                                        vals.Add("T"); ;
                                        vals.Add("U"); ;
                                        vals.Add("V"); ;
                                        vals.Add("W"); ;
                                        vals.Add("X"); ;
                                        vals.Add("Y"); ;
                                        vals.Add("Z");
                                        vals.Add("AA"); ;
                                        vals.Add("AB"); ;
                                        vals.Add("AC"); ;
                                        vals.Add("AD"); ;
                                        vals.Add("AE"); ;
                                        vals.Add("AF"); ;
                                        vals.Add("AG"); ;
                                        vals.Add("AH"); ;
                                        vals.Add("AI"); ;
                                        vals.Add("AJ"); ;
                                        vals.Add("AK"); ;
                                        vals.Add("AL"); ;
                                        vals.Add("AM"); ;
                                        vals.Add("AN"); ;
                                        vals.Add("AO"); ;
                                        vals.Add("AP"); ;
                                        vals.Add("AQ"); ;
                                        vals.Add("AR"); ;
                                        vals.Add("AS"); ;
                                        vals.Add("AT"); ;
                                        vals.Add("AU"); ;
                                        vals.Add("AV"); ;
                                        vals.Add("AW"); ;
                                        vals.Add("AX"); ;
                                        vals.Add("AY"); ;
                                        vals.Add("AZ");
                                        vals.Add("BA"); ;
                                        vals.Add("BB"); ;
                                        vals.Add("BC"); ;
                                        vals.Add("BD"); ;
                                        vals.Add("BE"); ;
                                        vals.Add("BF"); ;
                                        vals.Add("BG"); ;
                                        vals.Add("BH"); ;
                                        vals.Add("BI"); ;
                                        vals.Add("BJ"); ;
                                        vals.Add("BK"); ;
                                        vals.Add("BL"); ;
                                        vals.Add("BM"); ;
                                        vals.Add("BN"); ;
                                        vals.Add("BO"); ;
                                        vals.Add("BP"); ;
                                        vals.Add("BQ"); ;
                                        vals.Add("BR"); ;
                                        vals.Add("BS"); ;
                                        vals.Add("BT"); ;
                                        vals.Add("BU"); ;
                                        vals.Add("BV"); ;
                                        vals.Add("BW"); ;
                                        vals.Add("BX"); ;
                                        vals.Add("BY"); ;
                                        vals.Add("BZ");
                                        vals.Add("CA"); ;
                                        vals.Add("CB"); ;
                                        vals.Add("CC"); ;
                                        vals.Add("CD"); ;
                                        vals.Add("CE"); ;
                                        vals.Add("CF"); ;
                                        vals.Add("CG"); ;
                                        vals.Add("CH"); ;
                                        vals.Add("CI"); ;
                                        vals.Add("CJ"); ;
                                        vals.Add("CK"); ;
                                        vals.Add("CL"); ;
                                        vals.Add("CM"); ;
                                        vals.Add("CN"); ;
                                        vals.Add("CO"); ;
                                        vals.Add("CP"); ;
                                        vals.Add("CQ"); ;
                                        vals.Add("CR"); ;
                                        vals.Add("CS"); ;
                                        vals.Add("CT"); ;
                                        vals.Add("CU"); ;
                                        vals.Add("CV"); ;
                                        vals.Add("CW"); ;
                                        vals.Add("CX"); ;
                                        vals.Add("CY"); ;
                                        vals.Add("CZ");
                                        vals.Add("DA"); ;
                                        vals.Add("DB"); ;
                                        vals.Add("DC"); ;
                                        vals.Add("DD"); ;
                                        vals.Add("DE"); ;
                                        vals.Add("DF"); ;
                                        vals.Add("DG"); ;
                                        vals.Add("DH"); ;
                                        vals.Add("DI"); ;
                                        vals.Add("DJ"); ;
                                        vals.Add("DK"); ;
                                        vals.Add("DL"); ;
                                        vals.Add("DM"); ;
                                        vals.Add("DN"); ;
                                        vals.Add("DO"); ;
                                        vals.Add("DP"); ;
                                        vals.Add("DQ"); ;
                                        vals.Add("DR"); ;
                                        vals.Add("DS"); ;
                                        vals.Add("DT"); ;
                                        vals.Add("DU"); ;
                                        vals.Add("DV"); ;
                                        vals.Add("DW"); ;
                                        vals.Add("DX"); ;
                                        vals.Add("DY"); ;
                                        vals.Add("DZ");
                                    }
                                    else
                                    {
                                        SharedCode.Log.WriteError("Unrecognized revision schema: " + rev_file);
                                    }
                                    
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    SharedCode.Log.WriteError(ex, "ERROR! Unable to read revision schema file!: " + rev_file);
                }

            }
            else
            {
                // Without Revision.LST the labels are "1" to "200", so the first revision is "1".
                for (int i = 1; i <= 200; i++)
                {
                    vals.Add(i.ToString());
                }
            }

            // An empty or comment-only Revision.LST leaves the list empty, and the result stays
            // "00".
            if (vals.Count > 0)
            {
                retVal = vals[0];
            }
        }
        

        

        
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), retVal);

        return retVal;
    }
}
