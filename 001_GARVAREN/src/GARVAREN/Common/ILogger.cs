using System;
using System.IO.Compression;
using NLog;
using NLog.Targets;
using NLog.Targets.Wrappers;
using static SharedCode;  //  leave this reference in!

namespace GARVAREN.Common
{
    /// <summary>
    /// Automated logging system independent and safe from Solidworks unmanaged
    /// threading. Make sure to fill AsmName should be executed before any other
    /// access function is called.
    /// </summary>
    public interface ILogger
    {
        #region Properties

        /// <summary>
        /// Assembly name, required to be filled in before any other access function is called.
        /// </summary>
        string AsmName { get; set; }

        /// <summary>
        /// Full name of the log file.
        /// </summary>
        string FullLogFileName { get; }

        /// <summary>
        /// Number of days to save logs, by default, one week.
        /// </summary>
        int LogDays { get; }

        /// <summary>
        /// Folder location of log files.
        /// </summary>
        string LogFolder { get; }

        #endregion

        #region Other Methods
        /// <summary>Remove previous files based on setting.</summary>
        void RemoveOldLogs();

        /// <summary>Sets the values of logdays read from the log file.</summary>
        void SetInitialLogDays();

        /// <summary>Apply days settings.</summary>
        void SetLogDays(int setDays);

        /// <summary>Saves the logging options in a file.</summary>
        void SaveLogOptionsToFile();

        /// <summary>
        /// Should be done before using anything on this class.
        /// Warning, is different for automated vs on-demand logging.
        /// </summary>
        void SetLogOptionsFile(string folder);
        /// <summary>
        /// Returns the resulting archive path as a string. includeDbworks decides whether those
        /// extra logs are added to the archive.
        /// </summary>
        string ZipLogs(string applicationName, bool includeDbworks);
        #endregion

        #region Levels
/*
        https://github.com/NLog/NLog/wiki/LogLevel

        Logging system, from the highest severity to the lowest. Methods:
            * Fatal: something really bad happened. Sounds the alarm.
            * Error: thrown or rethrown exceptions, or something that should happen but didn't.
            * Warn: something unusual that doesn't necessarily disrupt the program.
            * Info: events of note, or backup epxeriences in case of future debuging.
            * Debug: Middle-of-function events that are only included for debug purposes.
            * Trace: Mid-loop events that are only included for debug purposes.
            * Write: Lightweight version of info for backwards compatibility. Do not use in new projects.
 */
        #endregion
        #region Logging Methods
        void WriteDebug(string msg, string methodParams);
        /// <summary>
        /// Overloads differ only in optional context; className and methodName let entries be
        /// traced to their source without stack walking.
        /// </summary>
        void WriteDebug(string msg, string className, string methodName, string methodParams);
        void WriteDebug(string msg);
        void WriteDebug(string msg, string className, string methodName);
        /// <summary>
        /// Exception-first and message-first orders both exist, so check argument order when
        /// choosing an overload.
        /// </summary>
        void WriteError(Exception ex, string msg, string methodParams);
        void WriteError(Exception ex, string msg, string className, string methodName, string methodParams);
        void WriteError(Exception ex, string msg, string className, string methodName);
        /// <summary>
        /// Takes the same arguments as the overload above in a different order, so that a call that
        /// puts msg first still compiles.
        /// </summary>
        void WriteError(string msg, Exception ex, string className, string methodName);
        void WriteError(Exception ex, string msg);
        void WriteError(string msg);
        void WriteError(string msg, string className, string methodName);
        void WriteError(string msg, string className, string methodName, string methodParams);
        void WriteFatal(Exception ex, string msg, string methodParams);
        void WriteFatal(Exception ex, string msg, string className, string methodName, string methodParams);
        void WriteFatal(Exception ex, string msg, string className, string methodName);
        void WriteFatal(string msg, Exception ex, string className, string methodName);
        void WriteFatal(Exception ex, string msg);
        /// <summary>
        /// Fatal is the highest NLog level and should be kept for failures the add-in cannot
        /// recover from.
        /// </summary>
        void WriteFatal(string msg);
        void WriteFatal(string msg, string className, string methodName);
        void WriteFatal(string msg, string className, string methodName, string methodParams);
        void WriteInfo(string msg, string methodParams);
        void WriteInfo(string msg, string className, string methodName, string methodParams);
        void WriteInfo(string msg);
        void WriteInfo(string msg, string className, string methodName);
        /// <summary>
        /// Separate from Write; both exist for older callers.
        /// </summary>
        void WriteToLog(string msg);
        void WriteTrace(string msg, string methodParams);
        void WriteTrace(string msg, string className, string methodName, string methodParams);
        void WriteTrace(string msg);
        void WriteTrace(string msg, string className, string methodName);
        void WriteWarn(string msg, string methodParams);
        void WriteWarn(string msg, string className, string methodName, string methodParams);
        void WriteWarn(string msg);
        void WriteWarn(string msg, string className, string methodName);
        /// <summary>
        /// Lightweight version of logging, do not use on new code.
        /// </summary>
        /// <param name="msg">Message</param>
        void Write(string msg);
        #endregion

        #region Method Tracing
        /// <summary>
        /// Log the start of the method call, including expected input
        /// parameters. Used for simple debugging of method input.
        /// Adds noise to log files, recommmended to only use while
        /// debugging a single method, client-triggered issue, etc.
        /// </summary>
        /// <param name="className">The name of current class/file</param>
        /// <param name="methodName">The method/function in said class</param>
        void TraceStart(string className, string methodName);

        /// <summary>
        /// Log the start of the method call, including expected input
        /// parameters. Used for simple debugging of method input.
        /// Adds noise to log files, recommmended to only use while
        /// debugging a single method, client-triggered issue, etc.
        /// 
        /// Example:
        ///     TraceStart("Logger", "TraceEnd", new object[]{methodParams, heck, test});
        /// 
        /// That method parameter format is required for any class to optionally be included.
        /// </summary>
        /// <param name="className">The name of current class/file</param>
        /// <param name="methodName">The method/function in said class</param>
        /// <param name="parameters">
        /// TraceStart(string className, string methodName, object[] parameters)
        /// overloaded method if you want to pass arrays or objects in.
        /// You can pass anything in, even full objects.
        /// </param>
        void TraceStart(string className, string methodName, object[] parameters);

        /// <summary>
        /// Log the start of the method call, including expected input
        /// parameters. Used for simple debugging of method input.
        /// Adds noise to log files, recommmended to only use while
        /// debugging a single method, client-triggered issue, etc.
        /// /// </summary>
        /// <param name="className">The name of current class/file</param>
        /// <param name="methodName">The method/function in said class</param>
        /// <param name="methodParams">The parameters passed into the method. May be a joined
        /// string or a list of comma seperated.</param>
        void TraceStart(string className, string methodName, string methodParams);

        /// <summary>
        /// Log a method's exit, including any parameters changed or embedded in pointers. Used
        /// for simple debugging of method input.
        /// Adds noise to log files, recommmended to only use while debugging a single method,
        /// client-triggered issue, etc.
        /// </summary>
        /// <param name="className">The name of current class/file</param>
        /// <param name="methodName">The method/function in said class</param>
        void TraceEnd(string className, string methodName);

        /// <summary>
        /// Log a method's exit, including any parameters changed or embedded in pointers. Used
        /// for simple debugging of method input.
        /// Adds noise to log files, recommmended to only use while debugging a single method,
        /// client-triggered issue, etc.
        /// 
        /// Example:
        ///     TraceEnd("Logger", "TraceEnd", new object[]{methodParams, heck, test});
        /// 
        /// That method parameter format is required for any class to optionally be included.
        /// </summary>
        /// <param name="className">The name of current class/file</param>
        /// <param name="methodName">The method/function in said class</param>
        void TraceEnd(string className, string methodName, object[] parameters);

        /// <summary>
        /// Log a method's exit, including any parameters changed or embedded in pointers. Used
        /// for simple debugging of method input.
        /// Adds noise to log files, recommmended to only use while debugging a single method,
        /// client-triggered issue, etc.
        /// /// </summary>
        /// <param name="className">The name of current class/file</param>
        /// <param name="methodName">The method/function in said class</param>
        /// <param name="methodParams">The parameters passed into the method. May be a joined
        /// string or a list of comma seperated.</param>
        void TraceEnd(string className, string methodName, string methodParams);

        #endregion

        #region Enable/Disable log levels
        /// <summary>
        /// Lets callers skip building costly debug messages when that level is switched off.
        /// </summary>
        bool IsDebugEnabled();
        bool IsInfoEnabled();
        /// <summary>
        /// Levels are switched in pairs, so Debug and Trace cannot be set independently through
        /// this interface.
        /// </summary>
        void DisableDebugAndTraceLogging();
        /// <summary>
        /// Turning these off hides exceptions from the log; pair every disable with the matching
        /// enable.
        /// </summary>
        void DisableErrorAndFatalLogging();
        void DisableInfoAndWarningLogging();
        void EnableDebugAndTraceLogging();
        void EnableErrorAndFatalLogging();
        void EnableInfoAndWarningLogging();
        #endregion
    }
}
