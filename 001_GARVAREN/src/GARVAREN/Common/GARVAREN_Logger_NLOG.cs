/*
 * Wraps NLog so that each log level of one named application goes to its own XML-formatted file
 * under a per-run folder in the user's temp directory, and adds housekeeping for options, old-log
 * removal and zipping logs. The Log property configures NLog lazily on its first read, building
 * six file targets whose paths come from a chain of cached properties: AsmName feeds AsmFolder,
 * which together with the date and time of first use gives LogFolder and the per-level file names.
 * Each Write method checks its level's enabled flag, may put class, method and parameter text into
 * NLog's process-wide global diagnostics context, logs, then clears those items to empty strings.
 * SetLogOptionsFile has to run before SetInitialLogDays or SaveLogOptionsToFile, which read or
 * write the day count and the two switchable flag pairs. RemoveOldLogs deletes dated folders older
 * than LogDays, and ZipLogs copies today's files into an archive in the temp folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using NLog;
using NLog.Config;
using NLog.Layouts;
using NLog.Targets;
using static SharedCode;

namespace GARVAREN.Common
{
    /// <summary>
    /// One instance stands for one application name. ConfigureLogging adds its targets and rules to
    /// the shared NLog configuration, so instances with different names can log side by side, each
    /// into its own folder under the temp directory.
    /// </summary>
    public class GARVAREN_Logger_NLOG: ILogger
    {
        /// <summary>
        /// Day count that SetInitialLogDays restores before it reads the options file, so a missing
        /// or out-of-range setting leaves seven days in force.
        /// </summary>
        private int defaultLogDays = 7;
        /// <summary>
        /// SetLogDays accepts only values from minLogDays to maxLogDays inclusive. Anything else,
        /// such as 0 or 31, is ignored and the current count is kept.
        /// </summary>
        public const int minLogDays = 1;
        public const int maxLogDays = 30;

        /// <summary>
        /// Per-level switches checked before every call into NLog. All start true. A disabled level
        /// returns without reading the Log property, so it neither writes nor triggers
        /// configuration. The Enable and Disable methods change them in pairs.
        /// </summary>
        private bool TraceEnabled = true;
        private bool DebugEnabled = true;
        private bool InfoEnabled = true;
        private bool WarnEnabled = true;
        private bool ErrorEnabled = true;
        private bool FatalEnabled = true;

        /// <summary>
        /// Keys that GetValueFromFile looks up in the options file, matched without regard to
        /// letter case, and that SaveLogOptionsToFile writes back.
        /// </summary>
        const string logDaysOpt = "DELETE_LOGS_AFTER_DAYS";
        const string debugOptOn = "LOG_DEBUG_AND_TRACE";
        const string infoOptOn = "LOG_INFO_AND_WARNINGS";

        //NLOG Logger
        NLog.Logger _log = null;
        /// <summary>
        /// Configures NLog the first time it is read, then returns the logger named by AsmName.
        /// ConfigureLogging routes only loggers whose name starts with AsmName to this instance's
        /// files, so AsmName must stay unchanged after the first log call.
        /// </summary>
        private NLog.Logger Log
        {
            get
            {
                if (_log == null)
                {
                    ConfigureLogging();
                }

                // Runs on every read, not only the first, so the returned logger always carries
                // the current AsmName.
                _log = LogManager.GetLogger(AsmName);

                return _log;
            }
        }

        internal string CurrentAppName = "";       

        string _asmName;
        /// <summary>
        /// Falls back to the executing assembly's name when unset, empty or whitespace, and caches
        /// that. The constructor sets it from appName, so a blank appName takes this fallback.
        /// </summary>
        public string AsmName
        {
            get
            {
                if (string.IsNullOrEmpty(_asmName) || string.IsNullOrWhiteSpace(_asmName))
                {
                    _asmName = Assembly.GetExecutingAssembly().GetName().Name;
                }

                return _asmName;
            }
            set
            {
                _asmName = value;
            }
        }

        string _logPrefix;
        /// <summary>
        /// Cached name stem for the run log and the options file, built from AsmName or, if that is
        /// blank, the assembly name. The fixed prefix is added unless the name already starts with
        /// it in any letter case: "Viewer" gives "MWPDM_Viewer", while "mwpdm_Viewer" is kept as it
        /// is.
        /// </summary>
        private string LogPrefix
        {
            get
            {
                if (string.IsNullOrEmpty(_logPrefix))
                {
                    string tempLogPrefix;

                    if (string.IsNullOrEmpty(AsmName) || string.IsNullOrWhiteSpace(AsmName))
                    {
                        tempLogPrefix = Assembly.GetExecutingAssembly().GetName().Name;
                    }
                    else
                    {
                        tempLogPrefix = AsmName;
                    }

                    if (!tempLogPrefix.ToUpper().StartsWith("MWPDM_"))
                    {
                        tempLogPrefix = "MWPDM_" + tempLogPrefix;
                    }

                    _logPrefix = tempLogPrefix;
                }

                return _logPrefix;
            }
        }

        string _logName;
        /// <summary>
        /// Run log file name made of LogPrefix, an underscore, the date and time of first read as
        /// yyyyMMdd_HHmmss, and .LOG. RemoveOldLogsLegacy skips a file with this name, so the
        /// current run's file is not deleted there.
        /// </summary>
        private string logName
        {
            get
            {
                if (string.IsNullOrEmpty(_logName))
                {
                    _logName = LogPrefix + "_" + GetDateAndTime() + ".LOG";
                }

                return _logName;
            }
        }

        string _asmFolder;
        /// <summary>
        /// Per-application root: the user's temp folder, a shared subfolder, then AsmName.
        /// RemoveOldLogs scans its direct subfolders as dates, and GetLogs reads from the same
        /// structure.
        /// </summary>
        private string AsmFolder
        {
            get
            {
                if (string.IsNullOrEmpty(_asmFolder) || string.IsNullOrWhiteSpace(_asmFolder))
                {
                    _asmFolder = Path.Combine(Path.GetTempPath(), "DaldeRio_PDM", AsmName);
                }

                return _asmFolder;
            }
        }

        string _logFolder;
        /// <summary>
        /// Per-run folder AsmFolder\yyyyMMdd\HHmmss, fixed at first read. Every per-level file is
        /// placed here. The date level is what RemoveOldLogs later deletes as a whole.
        /// </summary>
        public string LogFolder
        {
            get
            {
                if (string.IsNullOrEmpty(_logFolder))
                {
                    // At 09:05:07 the last level is 090507. The middle level is the eight digits
                    // from GetDate.
                    _logFolder = Path.Combine(AsmFolder, GetDate(), GetTime());
                }

                return _logFolder;
            }
        }

        string _fullLogFileName;
        /// <summary>
        /// Full path of the run log, LogFolder plus logName. Within this class, WriteOpeningDev is
        /// the reader that creates this file.
        /// </summary>
        public string FullLogFileName
        {
            get
            {
                if (string.IsNullOrEmpty(_fullLogFileName))
                {
                    _fullLogFileName = Path.Combine(LogFolder, logName);
                }

                return _fullLogFileName;
            }
        }

        string _traceLogFile;
        /// <summary>
        /// Per-level file paths, each made of AsmName, the level tag and the date and time of first
        /// read, inside LogFolder. For AsmName "Viewer" the trace file is
        /// Viewer_TRACE_yyyyMMdd_HHmmss.LOG. ConfigureLogging reads these once, and the cached
        /// value then stays for the life of the instance.
        /// </summary>
        private string TraceLogFile
        {
            get
            {
                if (string.IsNullOrEmpty(_traceLogFile) || string.IsNullOrWhiteSpace(_traceLogFile))
                {
                    
                    _traceLogFile = Path.Combine(LogFolder, AsmName + "_TRACE_" + GetDateAndTime() + ".LOG");
                }

                return _traceLogFile;
            }
        }

        string _debugLogFile;
        private string DebugLogFile
        {
            get
            {
                if (string.IsNullOrEmpty(_debugLogFile) || string.IsNullOrWhiteSpace(_debugLogFile))
                {
                    _debugLogFile = Path.Combine(LogFolder, AsmName + "_DEBUG_" + GetDateAndTime() + ".LOG");
                }

                return _debugLogFile;
            }
        }

        string _infoLogFile;
        private string InfoLogFile
        {
            get
            {
                if (string.IsNullOrEmpty(_infoLogFile) || string.IsNullOrWhiteSpace(_infoLogFile))
                {
                    _infoLogFile = Path.Combine(LogFolder, AsmName + "_INFO_" + GetDateAndTime() + ".LOG");
                }

                return _infoLogFile;
            }
        }

        string _warnLogFile;
        private string WarningLogFile
        {
            get
            {
                if (string.IsNullOrEmpty(_warnLogFile) || string.IsNullOrWhiteSpace(_warnLogFile))
                {
                    _warnLogFile = Path.Combine(LogFolder, AsmName + "_WARNING_" + GetDateAndTime() + ".LOG");
                }

                return _warnLogFile;
            }
        }

        string _errorLogFile;
        private string ErrorLogFile
        {
            get
            {
                if (string.IsNullOrEmpty(_errorLogFile) || string.IsNullOrWhiteSpace(_errorLogFile))
                {
                    _errorLogFile = Path.Combine(LogFolder, AsmName + "_ERROR_" + GetDateAndTime() + ".LOG");
                }

                return _errorLogFile;
            }
        }

        string _fatalLogFile;
        private string FatalLogFile
        {
            get
            {
                if (string.IsNullOrEmpty(_fatalLogFile) || string.IsNullOrWhiteSpace(_fatalLogFile))
                {
                    _fatalLogFile = Path.Combine(LogFolder, AsmName + "_FATAL_" + GetDateAndTime() + ".LOG");
                }

                return _fatalLogFile;
            }
        }

        /// <summary>
        /// Stores appName as AsmName only. No NLog setup and no file creation happen until the
        /// first enabled log call reads Log.
        /// </summary>
        public GARVAREN_Logger_NLOG(string appName)
        {
            AsmName = appName;
        }

        /// <summary>
        /// Builds one file target per level and adds rules whose minimum and maximum level are
        /// equal, so each message lands in exactly one file. Target names and the logger name
        /// pattern carry AsmName, keeping this instance's entries apart from those of other
        /// instances in the shared configuration.
        /// </summary>
        private void ConfigureLogging()
        {
            FileTarget trace = new FileTarget(AsmName + "traceLog");
            FileTarget debug = new FileTarget(AsmName + "debugLog");
            FileTarget info = new FileTarget(AsmName + "infoLog");
            FileTarget warn = new FileTarget(AsmName + "warningLog");
            FileTarget error = new FileTarget(AsmName + "errorLog");
            FileTarget fatal = new FileTarget(AsmName + "fatalLog");


            // Reading these properties fixes each file's name and time stamp now, at the first log
            // use, not at construction.
            trace.FileName = TraceLogFile;
            debug.FileName = DebugLogFile;
            info.FileName = InfoLogFile;
            warn.FileName = WarningLogFile;
            error.FileName = ErrorLogFile;
            fatal.FileName = FatalLogFile;

            // Set File Layout
            XmlLayout traceLayout = new XmlLayout();
            // Each layout writes one XML element per event, holding the time, the message, and the
            // class, method and methodParams items that the Write overloads place in the global
            // diagnostics context. Items the caller did not set render as empty.
            traceLayout.Elements.Add(
                new XmlElement("time", "${longdate}")
            );
            traceLayout.Elements.Add(
                new XmlElement("message", "${message}")
            );
            traceLayout.Elements.Add(
                new XmlElement("class", "${gdc:item=class}")
            );
            traceLayout.Elements.Add(
                new XmlElement("method", "${gdc:item=method}")
            );
            traceLayout.Elements.Add(
                new XmlElement("methodParams", "${gdc:item=methodParams}")
            );

            XmlLayout debugLayout = new XmlLayout();
            debugLayout.Elements.Add(
                new XmlElement("time", "${longdate}")
            );
            debugLayout.Elements.Add(
                new XmlElement("message", "${message}")
            );
            debugLayout.Elements.Add(
                new XmlElement("class", "${gdc:item=class}")
            );
            debugLayout.Elements.Add(
                new XmlElement("method", "${gdc:item=method}")
            );
            debugLayout.Elements.Add(
                new XmlElement("methodParams", "${gdc:item=methodParams}")
            );

            XmlLayout infoLayout = new XmlLayout();
            infoLayout.Elements.Add(
                new XmlElement("time", "${longdate}")
            );
            infoLayout.Elements.Add(
                new XmlElement("message", "${message}")
            );
            infoLayout.Elements.Add(
                new XmlElement("class", "${gdc:item=class}")
            );
            infoLayout.Elements.Add(
                new XmlElement("method", "${gdc:item=method}")
            );
            infoLayout.Elements.Add(
                new XmlElement("methodParams", "${gdc:item=methodParams}")
            );

            XmlLayout warningLayout = new XmlLayout();
            warningLayout.Elements.Add(
                new XmlElement("time", "${longdate}")
            );
            warningLayout.Elements.Add(
                new XmlElement("message", "${message}")
            );
            warningLayout.Elements.Add(
                new XmlElement("class", "${gdc:item=class}")
            );
            warningLayout.Elements.Add(
                new XmlElement("method", "${gdc:item=method}")
            );
            warningLayout.Elements.Add(
                new XmlElement("methodParams", "${gdc:item=methodParams}")
            );

            // Error and fatal layouts add an exception element rendered from the exception's
            // ToString output, which includes its stack trace. For calls made without an exception
            // this element is empty.
            XmlLayout errorLayout = new XmlLayout();
            errorLayout.Elements.Add(
                new XmlElement("time", "${longdate}")
            );
            errorLayout.Elements.Add(
                new XmlElement("message", "${message}")
            );
            errorLayout.Elements.Add(
                new XmlElement("exception", "${exception:format=tostring}")
            );
            errorLayout.Elements.Add(
                new XmlElement("class", "${gdc:item=class}")
            );
            errorLayout.Elements.Add(
                new XmlElement("method", "${gdc:item=method}")
            );
            errorLayout.Elements.Add(
                new XmlElement("methodParams", "${gdc:item=methodParams}")
            );

            XmlLayout fatalLayout = new XmlLayout();
            fatalLayout.Elements.Add(
                new XmlElement("time", "${longdate}")
            );
            fatalLayout.Elements.Add(
                new XmlElement("message", "${message}")
            );
            fatalLayout.Elements.Add(
                new XmlElement("exception", "${exception:format=tostring}")
            );
            fatalLayout.Elements.Add(
                new XmlElement("class", "${gdc:item=class}")
            );
            fatalLayout.Elements.Add(
                new XmlElement("method", "${gdc:item=method}")
            );
            fatalLayout.Elements.Add(
                new XmlElement("methodParams", "${gdc:item=methodParams}")
            );

            trace.Layout = traceLayout;
            debug.Layout = debugLayout;
            info.Layout = infoLayout;
            warn.Layout = warningLayout;
            error.Layout = errorLayout;
            fatal.Layout = fatalLayout;

            LoggingConfiguration config;
            // Reuses an existing configuration, so rules added by other instances or by a
            // configuration file stay in place. A new configuration is made only when none exists
            // yet.
            if (LogManager.Configuration == null)
            {
                config = new LoggingConfiguration();
            }
            else
            {
                config = LogManager.Configuration;
            }

            // Add rules
            config.AddRule(LogLevel.Trace, LogLevel.Trace, trace, AsmName + "*");
            // The pattern AsmName + "*" matches the logger name from the Log property and any name
            // that begins with it. For example, AsmName "Viewer" also matches a logger named
            // "ViewerTools".
            config.AddRule(LogLevel.Debug, LogLevel.Debug, debug, AsmName + "*");
            config.AddRule(LogLevel.Info, LogLevel.Info, info, AsmName + "*");
            config.AddRule(LogLevel.Warn, LogLevel.Warn, warn, AsmName + "*");
            config.AddRule(LogLevel.Error, LogLevel.Error, error, AsmName + "*");
            config.AddRule(LogLevel.Fatal, LogLevel.Fatal, fatal, AsmName + "*");

            // Assigning the configuration back makes NLog apply the added targets and rules to its
            // loggers.
            LogManager.Configuration = config;
        }

        /// <summary>
        /// Gives the local date as yyyyMMdd. Each part is read from a fresh DateTime.Now and
        /// zero-padded to two digits, so month 3 and day 5 become 03 and 05.
        /// </summary>
        private string GetDate()
        {
            string sYear = DateTime.Now.Year.ToString();
            string sMon = DateTime.Now.Month.ToString();
            string sDay = DateTime.Now.Day.ToString();

            while (sMon.Length < 2)
                sMon = "0" + sMon;

            while (sDay.Length < 2)
                sDay = "0" + sDay;

            return sYear + sMon + sDay;

        }

        /// <summary>
        /// Gives the local time as HHmmss on the 24-hour clock, padded the same way, so 9:05:07
        /// gives 090507.
        /// </summary>
        private string GetTime()
        {
            string sHour = DateTime.Now.Hour.ToString();
            string sMin = DateTime.Now.Minute.ToString();
            string sSec = DateTime.Now.Second.ToString();

            while (sHour.Length < 2)
                sHour = "0" + sHour;

            while (sMin.Length < 2)
                sMin = "0" + sMin;

            while (sSec.Length < 2)
                sSec = "0" + sSec;

            return sHour + sMin + sSec;
        }

        /// <summary>
        /// Joins date and time with an underscore as yyyyMMdd_HHmmss, the stamp used in every log
        /// file name here.
        /// </summary>
        private string GetDateAndTime()
        {
            return GetDate() + "_" + GetTime();
         }

        /// <summary>
        /// Creates the run log named by FullLogFileName with an opening XML root element, if that
        /// file does not exist yet, creating its folder first when needed. If the folder still does
        /// not exist after the attempt, no file is written.
        /// </summary>
        private void WriteOpeningDev()
        {
            if (!File.Exists(FullLogFileName))
            {
                string exMsg = "";
                string dirName = GetDirectoryFromFullFileName(FullLogFileName);
                if (!Directory.Exists(dirName))
                {
                    try
                    {
                        // A failure here is caught and only its message is kept. The Exists check
                        // below decides whether to go on.
                        Directory.CreateDirectory(dirName);
                    }
                    catch (Exception ex)
                    {
                        exMsg = ex.Message;
                    }
                }

                if (!Directory.Exists(dirName))
                {
                    string exMsg2 = "ERROR: Unable to create logging directory: " + Environment.NewLine + dirName;
                    if (exMsg != "")
                    {
                        exMsg2 += Environment.NewLine + Environment.NewLine + exMsg;
                        return;
                    }
                }
                else
                {
                    // Append is false, so the file is created fresh and holds only the opening
                    // root element.
                    StreamWriter w = new StreamWriter(FullLogFileName, false);
                    w.WriteLine("<log_mwpdm>");
                    w.Close();
                }
            }
        }

        /// <summary>
        /// Returns everything up to and including the last backslash, or an empty string when there
        /// is none. For example, "C:\Temp\a.LOG" gives "C:\Temp\". Only backslash separators are
        /// recognised.
        /// </summary>
        private string GetDirectoryFromFullFileName(string fullFileName)
        {
            string returnString = "";

            int lastSlash = fullFileName.LastIndexOf(@"\");
            if (lastSlash >= 0)
            {
                returnString = fullFileName.Substring(0, lastSlash);
                returnString += @"\";
            }

            return returnString;
        }

        #region Logging

        /// <summary>
        /// Routes by content. A message containing ERROR in any letter case, such as "Connection
        /// error", goes to WriteError. Everything else, warnings included, goes to WriteDebug and
        /// is subject to DebugEnabled.
        /// </summary>
        public void WriteToLog(string msg)
        {
            if (msg.ToUpper().IndexOf("ERROR") >= 0)
            {
                WriteError(msg);
            }
            else
            {
                WriteDebug(msg);
            }
        }

        /// <summary>
        /// The Write overloads share one pattern. They check the level's flag, set any given class,
        /// method and methodParams items in the global diagnostics context, log, then reset just
        /// those items to empty strings. The context is process-wide, so the reset keeps one call's
        /// values out of the next event's XML.
        /// </summary>
        public void WriteFatal(string msg)
        {
            if (FatalEnabled)
                Log.Fatal(msg);
        }

        public void WriteFatal(Exception ex, string msg)
        {
            if (FatalEnabled)
                Log.Fatal(ex, msg);
        }

        public void WriteFatal(Exception ex, string msg, string methodParams)
        {
            if (FatalEnabled)
            {
                // Only methodParams is set here. The class and method elements show whatever the
                // context holds, which is empty after the other overloads have reset them.
                NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams);

                Log.Fatal(ex, msg);

                NLog.GlobalDiagnosticsContext.Set("methodParams", "");
            }
        }

        public void WriteFatal(string msg, string className, string methodName)
        {
            if (FatalEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);

                Log.Fatal(msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
            }
        }

        public void WriteFatal(string msg, string className, string methodName, string methodParams)
        {
            if (FatalEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);
                NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams);

                Log.Fatal(msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
                NLog.GlobalDiagnosticsContext.Set("methodParams", "");
            }
        }

        public void WriteFatal(Exception ex, string msg, string className, string methodName)
        {
            if (FatalEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);

                Log.Fatal(ex, msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
            }
        }

        /// <summary>
        /// Behaves like the overload above; only the order of the message and exception parameters
        /// differs.
        /// </summary>
        public void WriteFatal(string msg, Exception ex, string className, string methodName)
        {
            if (FatalEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);

                Log.Fatal(ex, msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
            }
        }

        public void WriteFatal(Exception ex, string msg, string className, string methodName, string methodParams)
        {
            if (FatalEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);
                NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams);

                Log.Fatal(ex, msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
                NLog.GlobalDiagnosticsContext.Set("methodParams", "");
            }
        }

        /// <summary>
        /// The error overloads follow the fatal ones step for step, but check ErrorEnabled and go
        /// to the error file through the Error rule.
        /// </summary>
        public void WriteError(string msg)
        {
            if (ErrorEnabled)
                Log.Error(msg);
        }

        public void WriteError(Exception ex, string msg)
        {
            if (ErrorEnabled)
                Log.Error(ex, msg);
        }

        /// <summary>
        /// Sets and clears only methodParams, the same as the matching fatal overload.
        /// </summary>
        public void WriteError(Exception ex, string msg, string methodParams)
        {
            if (ErrorEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams);

                Log.Error(ex, msg);

                NLog.GlobalDiagnosticsContext.Set("methodParams", "");
            }
        }

        public void WriteError(string msg, string className, string methodName)
        {
            if (ErrorEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);

                Log.Error(msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
            }
        }

        public void WriteError(string msg, string className, string methodName, string methodParams)
        {
            if (ErrorEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);
                NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams);

                Log.Error(msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
                NLog.GlobalDiagnosticsContext.Set("methodParams", "");
            }
        }

        public void WriteError(Exception ex, string msg, string className, string methodName)
        {
            if (ErrorEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);

                Log.Error(ex, msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
            }
        }

        public void WriteError(string msg, Exception ex, string className, string methodName)
        {
            if (ErrorEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);

                Log.Error(ex, msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
            }
        }

        public void WriteError(Exception ex, string msg, string className, string methodName, string methodParams)
        {
            if (ErrorEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);
                NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams);

                Log.Error(ex, msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
                NLog.GlobalDiagnosticsContext.Set("methodParams", "");
            }
        }

        public void WriteInfo(string msg)
        {
            if (InfoEnabled)
                Log.Info(msg);
        }

        public void WriteInfo(string msg, string methodParams)
        {
            if (InfoEnabled)
            { 
                Log.Info(msg);
            }
        }

        public void WriteInfo(string msg, string className, string methodName)
        {
            if (InfoEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);

                Log.Info(msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
            }
        }

        public void WriteInfo(string msg, string className, string methodName, string methodParams)
        {
            if (InfoEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);
                NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams);

                Log.Info(msg);
                
                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
                NLog.GlobalDiagnosticsContext.Set("methodParams", "");
            }
        }

        public void WriteWarn(string msg)
        {
            if (WarnEnabled)
                Log.Warn(msg);
        }

        public void WriteWarn(string msg, string methodParams)
        {
            if (WarnEnabled)
            {
                Log.Warn(msg);
            }
        }

        public void WriteWarn(string msg, string className, string methodName)
        {
            if (WarnEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);

                Log.Warn(msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
            }
        }

        public void WriteWarn(string msg, string className, string methodName, string methodParams)
        {
            if (WarnEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);
                NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams);

                Log.Warn(msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
                NLog.GlobalDiagnosticsContext.Set("methodParams", "");
            }
        }

        /// <summary>
        /// WriteDebug also receives the non-error messages from WriteToLog and this class's own
        /// housekeeping notes, so turning debug off hides those notes too.
        /// </summary>
        public void WriteDebug(string msg)
        {
            if (DebugEnabled)
                Log.Debug(msg);
        }

        public void WriteDebug(string msg, string methodParams)
        {
            if (DebugEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams);

                Log.Debug(msg);

                NLog.GlobalDiagnosticsContext.Set("methodParams", "");
            }
        }

        public void WriteDebug(string msg, string className, string methodName)
        {
            if (DebugEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);

                Log.Debug(msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
            }
        }

        public void WriteDebug(string msg, string className, string methodName, string methodParams)
        {
            if (DebugEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);
                NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams);

                Log.Debug(msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
                NLog.GlobalDiagnosticsContext.Set("methodParams", "");
            }
        }

        /// <summary>
        /// Same as WriteDebug(msg): it goes to the debug file and is governed by DebugEnabled.
        /// </summary>
        public void Write(string msg)
        {
            if (DebugEnabled)
                Log.Debug(msg);
        }

        /// <summary>
        /// Most trace events come from TraceStart and TraceEnd, which mark method entry and exit.
        /// </summary>
        public void WriteTrace(string msg)
        {
            if (TraceEnabled)
                Log.Trace(msg);
        }

        public void WriteTrace(string msg, string methodParams)
        {
            if (TraceEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams);

                Log.Trace(msg);

                NLog.GlobalDiagnosticsContext.Set("methodParams", "");
            }
        }

        public void WriteTrace(string msg, string className, string methodName)
        {
            if (TraceEnabled)
            {
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);

                Log.Trace(msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
            }
        }

        public void WriteTrace(string msg, string className, string methodName, string methodParams)
        {
            if (TraceEnabled)
            {
                // Sets methodParams first, unlike the other four-argument overloads. All three
                // items are set before logging, so the event sees the same values either way.
                NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams);
                NLog.GlobalDiagnosticsContext.Set("class", className);
                NLog.GlobalDiagnosticsContext.Set("method", methodName);

                Log.Trace(msg);

                NLog.GlobalDiagnosticsContext.Set("class", "");
                NLog.GlobalDiagnosticsContext.Set("method", "");
                NLog.GlobalDiagnosticsContext.Set("methodParams", "");
            }
        }

        /// <summary>
        /// Joins the parameter array into one pipe-separated string and passes it to the string
        /// overload. Null entries become NULL, and an entry whose ToString throws becomes
        /// UNABLE_TO_CONVERT after an error is logged. For {"a", null, 3} the text is a|NULL|3. A
        /// null array makes the foreach throw, and the outer catch logs that as an error instead of
        /// passing it on.
        /// </summary>
        public void TraceEnd(string className, string methodName, object[] parameters)
        {
            if (TraceEnabled)
            {
                try
                {
                    System.Text.StringBuilder sb = new System.Text.StringBuilder("");
                    foreach (object tempObj in parameters)
                    {
                        string tempParam = "";
                        if (tempObj == null)
                        {
                            tempParam = "NULL";
                        }
                        else
                        {
                            try
                            {
                                tempParam = tempObj.ToString();
                            }
                            catch (Exception ex)
                            {
                                tempParam = "UNABLE_TO_CONVERT";
                                WriteError(ex, "Unable to convert a parameter to string " + className + "." + methodName);
                            }
                        }

                        // An empty builder marks the first entry, which gets no leading pipe.
                        if (sb.ToString() == "")
                        {
                            sb.Append(tempParam);
                        }
                        else
                        {
                            sb.Append("|" + tempParam);
                        }
                    }

                    // Calls the string overload, which logs END with the joined text as
                    // methodParams.
                    TraceEnd(className, methodName, sb.ToString());
                }
                catch (Exception ex)
                {
                    WriteError(ex, "Unable to trace with object list: " + className + "." + methodName);
                }
            }
        }

        /// <summary>
        /// Joins parameters the same way as the array form of TraceEnd above, but ends in a START
        /// trace entry.
        /// </summary>
        public void TraceStart(string className, string methodName, object[] parameters)
        {
            if (TraceEnabled)
            {
                try
                {
                    System.Text.StringBuilder sb = new System.Text.StringBuilder("");
                    foreach (object tempObj in parameters)
                    {
                        string tempParam = "";
                        if (tempObj == null)
                        {
                            tempParam = "NULL";
                        }
                        else
                        {
                            try
                            {
                                tempParam = tempObj.ToString();
                            }
                            catch (Exception ex)
                            {
                                tempParam = "UNABLE_TO_CONVERT";
                                WriteError(ex, "Unable to convert a parameter to string " + className + "." + methodName);
                            }
                        }

                        if (sb.ToString() == "")
                        {
                            sb.Append(tempParam);
                        }
                        else
                        {
                            sb.Append("|" + tempParam);
                        }
                    }

                    TraceStart(className, methodName, sb.ToString());
                }
                catch (Exception ex)
                {
                    WriteError(ex, "Unable to trace with object list: " + className + "." + methodName);
                }
            }
        }

        /// <summary>
        /// START and END are plain trace messages, so they go only to the trace file and only while
        /// TraceEnabled is true.
        /// </summary>
        public void TraceStart(string className, string methodName)
        {
            WriteTrace("START", className, methodName);
        }

        public void TraceStart(string className, string methodName, string methodParams)
        {
            WriteTrace("START", className, methodName, methodParams);
        }

        public void TraceEnd(string className, string methodName)
        {
            WriteTrace("END", className, methodName);
        }

        public void TraceEnd(string className, string methodName, string methodParams)
        {
            WriteTrace("END", className, methodName, methodParams);
        }

        #endregion

        /// <summary>
        /// Flags are switched in pairs that match the two options-file keys. Error and fatal have
        /// no options-file key and change only through direct calls to their pair methods.
        /// </summary>
        public void EnableDebugAndTraceLogging()
        {
            TraceEnabled = true;
            DebugEnabled = true;
        }

        public void DisableDebugAndTraceLogging()
        {
            TraceEnabled = false;
            DebugEnabled = false;
        }

        public void EnableInfoAndWarningLogging()
        {
            InfoEnabled = true;
            WarnEnabled = true;
        }

        public void DisableInfoAndWarningLogging()
        {
            InfoEnabled = false;
            WarnEnabled = false;
        }

        public void EnableErrorAndFatalLogging()
        {
            ErrorEnabled = true;
            FatalEnabled = true;
        }

        public void DisableErrorAndFatalLogging()
        {
            ErrorEnabled = false;
            FatalEnabled = false;
        }

        /// <summary>
        /// Reports the debug flag. Trace shares it through the paired toggles but has no separate
        /// check.
        /// </summary>
        public bool IsDebugEnabled()
        {
            if (DebugEnabled)
                return true;

            return false;
        }

        public bool IsInfoEnabled()
        {
            if (InfoEnabled)
                return true;

            return false;
        }

        private string LogOptionsFile;
        /// <summary>
        /// Sets the options file path to folder plus LogPrefix + "_LOG.PAR". SetInitialLogDays and
        /// SaveLogOptionsToFile both depend on this path, so call this first.
        /// </summary>
        public void SetLogOptionsFile(string folder)
        {
            LogOptionsFile = Path.Combine(folder, LogPrefix + "_LOG.PAR");
        }

        /// <summary>
        /// Resets LogDays to the default, then, if the options file exists, applies its day count
        /// and both flag pairs. A key that is missing, or has any value other than 0, FALSE, F or
        /// NO in any case, turns its pair on. So an options file without the debug key enables
        /// debug and trace.
        /// </summary>
        public void SetInitialLogDays()
        {
            TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());

            // The reset comes first so a day count from an earlier call does not outlive a file
            // that lacks a valid value.
            _logDays = defaultLogDays;

            if (LogOptionsFile != null)
            {
                if (File.Exists(LogOptionsFile))
                {
                    string val = GetValueFromFile(LogOptionsFile, logDaysOpt, "=");

                    int x;
                    // Non-numeric text is skipped, and SetLogDays drops numbers outside 1 to 30,
                    // so a value of 45 leaves the default of 7.
                    if (val != "" && int.TryParse(val, out x))
                    {
                        SetLogDays(x);
                    }

                    // GetValueFromFile returns an empty string, never null, when the key is
                    // absent, so ToUpper here always has a string to work on.
                    val = GetValueFromFile(LogOptionsFile, debugOptOn, "=").ToUpper();
                    if (val == "0" || val == "FALSE" || val == "F" || val == "NO")
                    {
                        DisableDebugAndTraceLogging();
                    }
                    else
                    {
                        EnableDebugAndTraceLogging();
                    }

                    val = GetValueFromFile(LogOptionsFile, infoOptOn, "=").ToUpper();
                    if (val == "0" || val == "FALSE" || val == "F" || val == "NO")
                    {
                        DisableInfoAndWarningLogging();
                    }
                    else
                    {
                        EnableInfoAndWarningLogging();
                    }
                }
                else
                {
                    // With no file, the flags keep their current values. Only LogDays has been
                    // reset to the default.
                    WriteDebug("LogOptionsFile does not exist: " + LogOptionsFile, GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
            }
            else
            {
                WriteDebug("LogOptionsFile is null", GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }

            TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        }

        /// <summary>
        /// Rewrites the options file with all three keys. Booleans are written as True or False,
        /// and SetInitialLogDays reads them back after ToUpper, so a saved False turns that pair
        /// off. Any failure, an unset path included, is swallowed without a log entry.
        /// </summary>
        public void SaveLogOptionsToFile()
        {
            try
            {
                using (StreamWriter writer = new StreamWriter(LogOptionsFile, false))
                {
                    writer.WriteLine(debugOptOn + "=" + DebugEnabled.ToString());
                    writer.WriteLine(infoOptOn + "=" + InfoEnabled.ToString());
                    // The saved count always lies within 1 to 30, because only SetLogDays and the
                    // default ever assign it.
                    writer.WriteLine(logDaysOpt + "=" + LogDays.ToString());
                    writer.Close();
                }
            }
            catch (Exception)
            {
                //Ignoring
            }
        }

        /// <summary>
        /// Assigned only in SetLogDays and SetInitialLogDays, so it stays within minLogDays and
        /// maxLogDays.
        /// </summary>
        private int _logDays = 7;
        public int LogDays
        {
            get
            {
                return _logDays;
            }
        }

        /// <summary>
        /// Out-of-range values are dropped without any log entry, so the caller cannot tell whether
        /// the value took effect except by reading LogDays.
        /// </summary>
        public void SetLogDays(int setDays)
        {
            if (setDays >= minLogDays && setDays <= maxLogDays)
            {
                _logDays = setDays;
            }
        }

        /// <summary>
        /// Deletes old log files of the flat layout whose name begins with LogPrefix. It reads the
        /// date from the eight characters after the prefix and its underscore. Files are gathered
        /// first and deleted after the scan. Each failed deletion is logged and the loop goes on.
        /// </summary>
        private void RemoveOldLogsLegacy()
        {
            TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), LogDays.ToString());

            // If the shared temp subfolder is missing, GetFiles throws. Nothing here or in
            // RemoveOldLogs catches that, so the caller receives it.
            DirectoryInfo dir = new DirectoryInfo(Path.Combine(Path.GetTempPath(), "DaldeRio_PDM"));

            // Legacy logs are flat files directly in the shared DaldeRio_PDM temp folder, named
            // from LogPrefix. The current layout puts them in dated subfolders per assembly.
            FileInfo[] aryFiles = dir.GetFiles(LogPrefix + "*.LOG");

            List<string> deleteList = new List<string>();

            foreach (FileInfo file in aryFiles)
            {
                string temp = file.Name;
                // The current run's log name is skipped by name, compared without regard to letter
                // case.
                if (temp.ToUpper() != logName.ToUpper())
                {
                    int dotPos = temp.LastIndexOf(".");
                    if (dotPos > 0)
                    {
                        temp = temp.Substring(0, dotPos);
                        // Needs at least one character after the prefix and its underscore.
                        // Shorter names are skipped.
                        if (temp.Length > LogPrefix.Length + 1)
                        {
                            temp = temp.Substring(LogPrefix.Length + 1);
                            if (temp.Length > 8)
                            {
                                // For a stem like PREFIX_yyyyMMdd_HHmmss, cutting after the prefix
                                // and underscore and keeping eight characters leaves yyyyMMdd.
                                temp = temp.Substring(0, 8);
                            }

                            //If only digits, then assume TEMP.YYYYMMDD format and convert to YYYY/MM/DD
                            int dummyNum;
                            if (temp.Length == 8 && int.TryParse(temp, out dummyNum))
                            {
                                string tempYear = temp.Substring(0, 4);
                                string tempMonth = temp.Substring(4, 2);
                                string tempDay = temp.Substring(6);

                                // The rebuilt text is month/day/year, which DateTime.TryParse
                                // reads with the invariant culture.
                                temp = tempMonth + "/" + tempDay + "/" + tempYear;
                            }

                            DateTime dtTemp;
                            try
                            {
                                if (DateTime.TryParse(temp, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out dtTemp))
                                {
                                    // A date parsed this way is midnight of that day. With LogDays
                                    // at 7, a file is deleted once more than seven days have
                                    // passed since that midnight.
                                    if (dtTemp.AddDays(LogDays) < DateTime.Now)
                                    {
                                        deleteList.Add(file.FullName);
                                    }
                                }
                                else
                                {
                                    // Names whose date part does not parse are left in place and
                                    // noted only in the debug log.
                                    WriteDebug("unable to convert date time: " + temp, GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                                }
                            }
                            catch (Exception ex)
                            {
                                WriteError(ex, "Unable to get date from file name: " + file.Name, GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                            }
                        }
                    }
                }
            }

            foreach (string fileName in deleteList)
            {
                try
                {
                    WriteDebug("Will delete: " + fileName, GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    File.Delete(fileName);
                }
                catch (Exception ex)
                {
                    WriteError(ex, "Unable to delete file: " + fileName, GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
            }

            TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), LogDays.ToString());
        }

        /// <summary>
        /// Removes legacy flat files first. It then deletes whole date folders under AsmFolder that
        /// are older than LogDays, together with every run folder and file inside them.
        /// </summary>
        public void RemoveOldLogs()
        {
            TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), LogDays.ToString());

            //Remove legacy files
            RemoveOldLogsLegacy();

            List<DirectoryInfo> deleteList = new List<DirectoryInfo>();

            DirectoryInfo dir = new DirectoryInfo(AsmFolder);
            // GetDirectories throws if AsmFolder does not exist yet. This method does not catch
            // that, so the exception reaches the caller.
            DirectoryInfo[] aryDir = dir.GetDirectories();

            foreach (DirectoryInfo d in aryDir)
            {
                string temp = d.Name;
                // Names shorter than eight characters are skipped. In longer names everything from
                // the seventh character on becomes the day, which then fails to parse, and the
                // folder is left alone.
                if (temp.Length >= 8)
                {
                    string tempYear = temp.Substring(0, 4);
                    string tempMonth = temp.Substring(4, 2);
                    string tempDay = temp.Substring(6);

                    // This uses the same month/day/year rebuild as the legacy path, parsed with
                    // the invariant culture. The first 8 characters of a folder name are
                    // taken as YYYYMMDD, the format GetDate produces.
                    temp = tempMonth + "/" + tempDay + "/" + tempYear;

                    DateTime dtTemp;
                    if (DateTime.TryParse(temp, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out dtTemp))
                    {
                        // Today's folder, which holds the running log, parses to today's midnight.
                        // It is therefore not past the cutoff while LogDays is at least 1.
                        if (dtTemp.AddDays(LogDays) < DateTime.Now)
                        {
                            deleteList.Add(d);
                        }
                    }
                }
            }

            foreach (DirectoryInfo dInfo in deleteList)
            {
                try
                {
                    WriteDebug("Will delete: " + dInfo.FullName, GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    // Recursive delete. A failure on any folder, such as a locked file inside it,
                    // is logged and the next folder is tried.
                    Directory.Delete(dInfo.FullName, true);
                }
                catch (Exception ex)
                {
                    WriteError(ex, "Unable to delete folder: " + dInfo.FullName, GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
            }

            TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), LogDays.ToString());
        }

        /// <summary>
        /// Scans the file line by line for the first line whose text before the first sepChar,
        /// trimmed and compared without letter case, equals field, and returns the trimmed rest.
        /// Tabs become spaces before trimming, so a line like "  delete_logs_after_days = 14"
        /// yields "14". A missing file, an unreadable file or no match gives an empty string.
        /// </summary>
        private string GetValueFromFile(string file, string field, string sepChar)
        {
            TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), file + "|" + field + "|" + sepChar);

            string retValue = "";

            if (File.Exists(file))
            {
                StreamReader reader = null;
                try
                {
                    reader = new StreamReader(file);
                }
                catch
                {
                    reader = null;
                }

                if (reader != null)
                {
                    while (!reader.EndOfStream)
                    {
                        string line = reader.ReadLine();

                        if (line.Length > 0)
                        {
                            line = line.Replace("\t", " ");
                            line = line.Trim();

                            if (line.Length > 0)
                            {
                                int sepPos = line.IndexOf(sepChar);
                                // Requires a non-empty key before the separator and at least one
                                // character after it, so "=5" and "KEY=" are skipped.
                                if (sepPos > 0 && sepPos < line.Length - 1)
                                {
                                    string option = line.Substring(0, sepPos);
                                    string value = line.Substring(sepPos + 1);
                                    option = option.Trim();
                                    value = value.Trim();

                                    if (option.ToUpper() == field.ToUpper())
                                    {
                                        retValue = value;
                                        // The first match wins, and later lines with the same key
                                        // are not read.
                                        break;
                                    }
                                }
                            }
                        }
                    }

                    reader.Close();
                }
            }

            TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), file + "|" + field + "|" + sepChar + "|" + retValue);

            return retValue;
        }
        /// <summary>
        /// Copies today's log files for applicationName, plus today's GetDbWorksLogs files when
        /// includeDbworks is true, into a new stamped folder in the temp directory. It then zips
        /// that folder into an archive alongside it and returns the archive path. Tracing and
        /// errors go through SharedCode.Log instead of this instance. If zipping fails, the error
        /// is logged and the path is still returned whether or not the file was written.
        /// </summary>
        public string ZipLogs(string applicationName, bool includeDbworks)
        {
            SharedCode.Log.TraceStart("GARVAREN.Common.GARVAREN_Logger_NLOG", MethodBase.GetCurrentMethod().Name, new object[] { applicationName, includeDbworks});

            string tempFolder = Path.Combine(Path.GetTempPath(), applicationName.ToUpper() + "_ABOUT_" + SharedCode.General_Library.GetDateAndTimeString());
            Directory.CreateDirectory(tempFolder);

            List<string> logFiles = GetLogs(applicationName);

            List<string> dbworksLogs = new List<string>();

            if (includeDbworks)
            {
                dbworksLogs = GetDbWorksLogs();
            }

            foreach (string s in logFiles)
            {
                string fileName = Path.GetFileName(s);
                string tempFile = Path.Combine(tempFolder, fileName);
                try
                {
                    // Overwrite is on, so when two source files share a name, only the one copied
                    // last remains.
                    File.Copy(s, tempFile, true);
                }
                catch (Exception ex)
                {
                    SharedCode.Log.WriteError(ex, "Unable to copy file " + s + " to " + tempFile, "GARVAREN.Common.GARVAREN_Logger_NLOG", MethodBase.GetCurrentMethod().Name);
                }
            }

            foreach (string s in dbworksLogs)
            {
                string fileName = Path.GetFileName(s);
                string tempFile = Path.Combine(tempFolder, fileName);
                try
                {
                    File.Copy(s, tempFile, true);
                }
                catch (Exception ex)
                {
                    SharedCode.Log.WriteError(ex, "Unable to copy file " + s + " to " + tempFile, "GARVAREN.Common.GARVAREN_Logger_NLOG", MethodBase.GetCurrentMethod().Name);
                }
            }

            // CreateFromDirectory throws when an archive of this name already exists. The catch
            // below logs that case.
            string zipFile = Path.Combine(Path.GetTempPath(), "About " + applicationName.ToUpper() + "_" + SharedCode.General_Library.GetDateAndTimeString() + ".zip");

            try
            {
                System.IO.Compression.ZipFile.CreateFromDirectory(tempFolder, zipFile);
            }
            catch (Exception ex)
            {
                SharedCode.Log.WriteError(ex, "Unable to create zip file: " + zipFile, "GARVAREN.Common.GARVAREN_Logger_NLOG", MethodBase.GetCurrentMethod().Name);
            }

            SharedCode.Log.TraceEnd("GARVAREN.Common.GARVAREN_Logger_NLOG", MethodBase.GetCurrentMethod().Name, new object[] { applicationName, includeDbworks, zipFile});

            return zipFile;
        }

        /// <summary>
        /// Collects every file exactly one level inside today's date folder for applicationName,
        /// that is, the files of each run started today. Files placed directly in the date folder,
        /// or deeper, are not included.
        /// </summary>
        private List<string> GetLogs(string applicationName)
        {
            SharedCode.Log.TraceStart("GARVAREN.Common.GARVAREN_Logger_NLOG", MethodBase.GetCurrentMethod().Name, applicationName);

            List<string> returnValue = new List<string>();

            // The first 8 characters of the date-time string are taken as the yyyyMMdd folder
            // name, so only today's runs are collected. A missing date folder gives no files.
            string tempDate = SharedCode.General_Library.GetDateAndTimeString().Substring(0, 8);

            DirectoryInfo dir = new DirectoryInfo(Path.Combine(Path.GetTempPath(), "DaldeRio_PDM", applicationName, tempDate));
            
            // A missing date folder yields an empty array here instead of an exception, so no runs
            // today means an empty list.
            foreach (DirectoryInfo subDir in dir.Exists ? dir.GetDirectories() : new DirectoryInfo[0])
            {
                foreach (FileInfo file in subDir.GetFiles())
                {
                    returnValue.Add(file.FullName);
                }
            }

            SharedCode.Log.TraceEnd("GARVAREN.Common.GARVAREN_Logger_NLOG", MethodBase.GetCurrentMethod().Name, new object[] { applicationName, returnValue.Count.ToString()});

            return returnValue;
        }

        /// <summary>
        /// Lists files directly in the temp folder whose names start with DBWORKS_ followed by
        /// today's eight-digit date and end in .LOG. Subfolders are not searched.
        /// </summary>
        private List<string> GetDbWorksLogs()
        {
            SharedCode.Log.TraceStart("GARVAREN.Common.GARVAREN_Logger_NLOG", MethodBase.GetCurrentMethod().Name);

            List<string> returnValue = new List<string>();

            string currentTemp = Path.GetTempPath();

            string tempDate = SharedCode.General_Library.GetDateAndTimeString().Substring(0, 8);

            DirectoryInfo dir = new DirectoryInfo(currentTemp);
            foreach (FileInfo file in dir.GetFiles("DBWORKS_" + tempDate + "*.LOG"))
            {
                returnValue.Add(file.FullName);
            }

            SharedCode.Log.TraceEnd("GARVAREN.Common.GARVAREN_Logger_NLOG", MethodBase.GetCurrentMethod().Name, returnValue.Count.ToString());

            return returnValue;
        }

    } //Class GARVAREN_Logger_NLOG
} //Namespace GARVAREN.Common
