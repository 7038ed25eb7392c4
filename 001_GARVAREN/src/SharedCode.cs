/*
 * Keeps the process-wide services shared by one or more applications in one process. These are an
 * NLog logger per upper-cased application name, a window-position manager, localization, and a
 * lazily built PDM API, database connection, general library and revision scheme. Initialize must
 * run first, since the service getters throw NotImplementedException while their field is null and
 * nothing has been initialized. The current application is switched by SetApplication, or by
 * reading Log or WinPositions from another application's assembly. It also hooks
 * AppDomain.AssemblyResolve and passes failed assembly loads to AssemblyResolverHelper.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using GARVAREN.Common;

public class SharedCode
{
    #region Global Varibles
    /// <summary>
    /// Process-wide, not per application; once any application has initialized, the lazy getters
    /// may construct their services.
    /// </summary>
    private static bool isInitialized = false;
    /// <summary>
    /// Upper-cased name of the current application; it is the key into AllLogs and the
    /// window-position set.
    /// </summary>
    private static string AppName;
    /// <summary>
    /// A name's presence here, upper-cased, is what AppIsInitialized treats as "initialized".
    /// </summary>
    private static Dictionary<string, ILogger> AllLogs = new Dictionary<string, ILogger>();

    private static bool eventsHandled = false;
    private static AssemblyResolverHelper _asmResolveHelp;

    private static ILogger _log;
    /// <summary>
    /// Only one API instance exists, and every registered application shares it.
    /// </summary>
    private static DaldeRioPDMApi _myMwPdmApi;
    private static DatabaseConnection _dbConnection;
    private static Localization _localizer;
    private static GeneralLibrary _genLib;
    private static RevisionScheme _revScheme;
    private static IWindowsManager _winPositions;
    #endregion

    #region Public Methods
    /// <summary>
    /// Registering a name that is already known, in any case, does nothing, so calling this twice
    /// is harmless.
    /// </summary>
    public static void Initialize(string ApplicationName)
    {
        if (AppIsInitialized(ApplicationName) == false)
        {
            AppName = ApplicationName.ToUpper();
            // The resolver is hooked before the logger is built, so NLog itself can be found.
            // Tracing must be skipped for NLog, because Log throws here while _log is null and
            // isInitialized is false.
            SetEvents();

            ILogger logger = new GARVAREN_Logger_NLOG(ApplicationName);
            // Upper-cased so lookups from AppIsInitialized, SetApplication and SetLogForAsm match
            // whatever case the caller used.
            AllLogs.Add(ApplicationName.ToUpper(), logger);            
            _log = logger;

            _localizer = new Localization(ApplicationName);

            WindowsManager winps = new WindowsManager();
            winps.AddApplication(ApplicationName);
            _winPositions = winps;

            isInitialized = true;
        }
    }

    /// <summary>
    /// Every public member of an application calls this first. It makes the named application
    /// current for the logger and the window positions, as a read of Log from that application's
    /// assembly does, and initializes an application that has not been initialized yet.
    /// </summary>
    public static void SetApplication(string ApplicationName)
    {
        if (AppIsInitialized(ApplicationName) == false)
        {
            Initialize(ApplicationName);
        }
        else if (AppName != ApplicationName.ToUpper())
        {
            AppName = ApplicationName.ToUpper();
            // This lookup cannot miss, because AppIsInitialized has just confirmed the key exists.
            _log = AllLogs[AppName];
            (_winPositions as WindowsManager).SetCurrentWindowPositions(AppName);
        }
    }
    #endregion

    #region Private Methods
    /// <summary>
    /// Case-insensitive because both sides are upper-cased.
    /// </summary>
    private static bool AppIsInitialized(string ApplicationName)
    {
        bool returnValue = false;
        if (AllLogs.ContainsKey(ApplicationName.ToUpper()))
        {
            returnValue = true;
        }
        return returnValue;
    }
    /// <summary>
    /// Built on first use; it also hooks the resolve event if no Initialize has done so yet.
    /// </summary>
    private static AssemblyResolverHelper AsmResolveHelp
    {
        get
        {
            if (_asmResolveHelp == null)
            {
                if (!eventsHandled) SetEvents();

                _asmResolveHelp = new AssemblyResolverHelper();
            }
            return _asmResolveHelp;
        }
    }

    #endregion

    #region Public Properties
    /// <summary>
    /// Besides returning the logger, each read with a logger present can switch the current
    /// application to the one matching the calling assembly. A read from another application's code
    /// therefore changes what later reads return.
    /// </summary>
    public static ILogger Log
    {
        get
        {
            if (_log == null)
            {
                if (!isInitialized)
                    throw new NotImplementedException("The SharedCode class MUST be initialized by calling the Initialize method first!");
            }
            else
            {
                // The calling assembly is the one whose code read Log, so it identifies which
                // application is asking.
                Assembly callingAsm = Assembly.GetCallingAssembly();
                if (callingAsm != null)
                {
                    SetLogForAsm(callingAsm);
                }
            }
            return _log;
        }
    }
    /// <summary>
    /// Maps an assembly to an application by the part of its name before the first dot,
    /// upper-cased, so "Foo.Bar" gives "FOO". "GARVAREN" and the current application are skipped. An
    /// unknown name leaves both the logger and the window positions unchanged.
    /// </summary>
    private static void SetLogForAsm(Assembly callingAsm)
    {
        string asmName = callingAsm.GetName().Name;
        if (asmName.Contains("."))
        {
            int idx = asmName.IndexOf(".");
            asmName = asmName.Substring(0, idx);
        }
        asmName = asmName.ToUpper();
        // Assemblies named GARVAREN are shared code and never switch the application. Reads from
        // the current application's own assembly skip the work.
        if ((!asmName.Equals("GARVAREN")) && (AppName != asmName))
        {
            if (AllLogs.ContainsKey(asmName))
            {
                _log = AllLogs[asmName];
                AppName = asmName;
            }

            (_winPositions as WindowsManager).SetCurrentWindowPositions(asmName);
        }
    }
    /// <summary>
    /// The first access builds the API and then sets up logging from the API's user folder: options
    /// file, initial retention days and removal of old logs. That log housekeeping therefore waits
    /// until something touches the API.
    /// </summary>
    public static DaldeRioPDMApi MyMwPdmApi
    {
        get
        {
            if (_myMwPdmApi == null)
            {
                if (!isInitialized)
                    throw new NotImplementedException("The SharedCode class MUST be initialized by calling the Initialize method first!");

                // The field is assigned before the logging calls below, so any nested read of
                // MyMwPdmApi gets this same instance instead of building another.
                _myMwPdmApi = new DaldeRioPDMApi();
                Log.WriteDebug("MyMwPdmApi initialized...");

                Log.SetLogOptionsFile(_myMwPdmApi.MyUserFolder);
                Log.SetInitialLogDays();
                Log.RemoveOldLogs();
                Log.WriteDebug("MyMwPdmApi initialized done...");
            }
            return _myMwPdmApi;
        }
    }
    public static DatabaseConnection DBConnection
    {
        get
        {
            if (_dbConnection == null)
            {
                if (!isInitialized)
                    throw new NotImplementedException("The SharedCode class MUST be initialized by calling the Initialize method first!");

                _dbConnection = new DatabaseConnection();
            }
            return _dbConnection;
        }
    }
    /// <summary>
    /// Nothing is built here, because Initialize creates the localizer.
    /// </summary>
    public static Localization Localizer
    {
        get
        {
            if (_localizer == null)
            {
                if (!isInitialized)
                    throw new NotImplementedException("The SharedCode class MUST be initialized by calling the Initialize method first!");
            }
            return _localizer;
        }
    }
    public static GeneralLibrary General_Library
    {
        get
        {
            if (_genLib == null)
            {
                if (!isInitialized)
                    throw new NotImplementedException("The SharedCode class MUST be initialized by calling the Initialize method first!");

                _genLib = new GeneralLibrary();
            }
            return _genLib;
        }
    }
    public static RevisionScheme RevScheme
    {
        get
        {
            if (_revScheme == null)
            {
                if (!isInitialized)
                    throw new NotImplementedException("The SharedCode class MUST be initialized by calling the Initialize method first!");

                _revScheme = new RevisionScheme();
            }
            return _revScheme;
        }
    }
    /// <summary>
    /// Reading this from an application's assembly switches the current application in the same way
    /// as reading Log.
    /// </summary>
    public static IWindowsManager WinPositions
    {
        get
        {
            if (_winPositions == null)
            {
                if (!isInitialized)
                    throw new NotImplementedException("The SharedCode class MUST be initialized by calling the Initialize method first!");
            }
            else
            {
                Assembly callingAsm = Assembly.GetCallingAssembly();
                if (callingAsm != null)
                {
                    SetLogForAsm(callingAsm);
                }
            }
            return _winPositions;
        }
    }
    #endregion


    #region Static Methods that handle the new Resolve Event Handler
    private static void SetEvents()
    {
        // Each call adds another subscription, because only AsmResolveHelp checks eventsHandled.
        AppDomain.CurrentDomain.AssemblyResolve += MyResolveEventHandler;
        eventsHandled = true;
    }
    /// <summary>
    /// Called by the runtime when a load fails; returning null lets that load fail as usual.
    /// </summary>
    private static Assembly MyResolveEventHandler(object sender, ResolveEventArgs args)
    {
        // Get passed assembly name - no version, public key, or culture
        int commaIdx = args.Name.IndexOf(",");
        // Example: "NLog, Version=x, Culture=neutral" becomes "NLog"; a name with no comma is used
        // whole.
        string asmName = commaIdx >= 0 ? args.Name.Substring(0, commaIdx) : args.Name;
        
        bool doTrace = true;
        // Case-insensitive, so "nlog" is also left untraced.
        if (asmName.ToUpper() == "NLOG")
        {
            // Do not trace because that would be called before logger initialized ...
            doTrace = false;
        }
        
        if (doTrace)
        {
            Log.TraceStart("SharedCode", System.Reflection.MethodBase.GetCurrentMethod().ToString(), asmName);
        }
        
        // The flag is passed on so the helper can avoid tracing for NLog as well.
        Assembly MyAssembly = AsmResolveHelp.ResolveThis(asmName, doTrace);

        if (doTrace)
        {
            if (MyAssembly == null)
            {
                Log.TraceEnd("SharedCode", System.Reflection.MethodBase.GetCurrentMethod().ToString(), asmName + "|Not Resolved");
            }
            else
            {
                Log.TraceEnd("SharedCode", System.Reflection.MethodBase.GetCurrentMethod().ToString(), asmName + "|Resolved");
            }
        }

        return MyAssembly;
    }
    #endregion

}
