' Sends the program's log calls to NLog, which writes each event as an XML element into the single
' file named by FullFileName. The constructor first writes a "<log_mwpdm>" line if that file does
' not exist yet. It then registers six file targets, one per level, that all write to that file
' with the same XML fields; the error and fatal targets also carry the exception. Each Write
' overload checks the matching enabled flag from the base class, puts class, method and parameter
' text into NLog's process-wide global diagnostics context, logs, and then blanks those values
' again. Write picks a level from keywords in the message text.
Imports NLog

''' <summary>
''' Implements the level writers that Logger_Base declares as overridable. FullFileName and the
''' *Enabled flags used below are inherited from it.
''' </summary>
Friend Class GARVAREN_Logger_NLOG : Inherits Logger_Base

    ''' <summary>
    ''' Holds the logger fetched in the constructor; it is Nothing only until GetLogger has been
    ''' called.
    ''' </summary>
    Private Property _log As NLog.Logger

    ''' <summary>
    ''' Returns the cached logger, rebuilding the file header, the configuration and the logger if
    ''' _log is still Nothing. The name "selnotix" must stay matched by the "selnotix*" pattern in
    ''' ConfigureLoggingNLog; otherwise no rule routes its events and nothing reaches the file.
    ''' </summary>
    Private ReadOnly Property Log As NLog.Logger
        Get
            If IsNothing(_log) Then
                WriteInitialLogElement()
                ConfigureLoggingNLog()
                _log = LogManager.GetLogger("selnotix")
            End If
            Return _log
        End Get
    End Property

    ''' <summary>
    ''' Order matters here. The header line is written before NLog first writes to the file, so for
    ''' a new file it is the first line. The configuration is applied before the logger is fetched,
    ''' so the logger uses the six rules.
    ''' </summary>
    Friend Sub New()
        WriteInitialLogElement()
        ConfigureLoggingNLog()
        _log = LogManager.GetLogger("selnotix")
    End Sub

    ''' <summary>
    ''' Builds one FileTarget per level and adds a rule for each to the current NLog configuration.
    ''' The target names differ only so NLog can tell them apart. All six targets write to the same
    ''' FullFileName, so every level is interleaved in one file in the order the events are logged.
    ''' </summary>
    Private Sub ConfigureLoggingNLog()
        ' Targets
        Dim t_Trace = New NLog.Targets.FileTarget("selnotixtraceLog")
        Dim t_Debug = New NLog.Targets.FileTarget("selnotixdebugLog")
        Dim t_Info = New NLog.Targets.FileTarget("selnotixinfoLog")
        Dim t_Warn = New NLog.Targets.FileTarget("selnotixwarningLog")
        Dim t_Error = New NLog.Targets.FileTarget("selnotixerrorLog")
        Dim t_Fatal = New NLog.Targets.FileTarget("selnotixfatalLog")

        t_Trace.FileName = FullFileName
        t_Debug.FileName = FullFileName
        t_Info.FileName = FullFileName
        t_Warn.FileName = FullFileName
        t_Error.FileName = FullFileName
        t_Fatal.FileName = FullFileName

        ' Layouts
        Dim l_Trace As New NLog.Layouts.XmlLayout
        ' Each target gets its own XmlLayout so the fields can differ by level; only the error and
        ' fatal layouts add an exception element.
        Dim l_Debug As New NLog.Layouts.XmlLayout
        Dim l_Info As New NLog.Layouts.XmlLayout
        Dim l_Warn As New NLog.Layouts.XmlLayout
        Dim l_Error As New NLog.Layouts.XmlLayout
        Dim l_Fatal As New NLog.Layouts.XmlLayout

        ' Each event becomes one XML element with these children: time as ${longdate}, the level
        ' in capitals, the message text, and class, method and methodParams read from the global
        ' diagnostics context. The Write overloads fill those context values just before logging
        ' and blank them right after.
        l_Trace.Elements.Add(New NLog.Layouts.XmlElement("time", "${longdate}"))
        l_Trace.Elements.Add(New NLog.Layouts.XmlElement("level", "${level:upperCase=true}"))
        l_Trace.Elements.Add(New NLog.Layouts.XmlElement("message", "${message}"))
        l_Trace.Elements.Add(New NLog.Layouts.XmlElement("class", "${gdc:item=class}"))
        l_Trace.Elements.Add(New NLog.Layouts.XmlElement("method", "${gdc:item=method}"))
        l_Trace.Elements.Add(New NLog.Layouts.XmlElement("methodParams", "${gdc:item=methodParams}"))

        l_Debug.Elements.Add(New NLog.Layouts.XmlElement("time", "${longdate}"))
        l_Debug.Elements.Add(New NLog.Layouts.XmlElement("level", "${level:upperCase=true}"))
        l_Debug.Elements.Add(New NLog.Layouts.XmlElement("message", "${message}"))
        l_Debug.Elements.Add(New NLog.Layouts.XmlElement("class", "${gdc:item=class}"))
        l_Debug.Elements.Add(New NLog.Layouts.XmlElement("method", "${gdc:item=method}"))
        l_Debug.Elements.Add(New NLog.Layouts.XmlElement("methodParams", "${gdc:item=methodParams}"))

        l_Info.Elements.Add(New NLog.Layouts.XmlElement("time", "${longdate}"))
        l_Info.Elements.Add(New NLog.Layouts.XmlElement("level", "${level:upperCase=true}"))
        l_Info.Elements.Add(New NLog.Layouts.XmlElement("message", "${message}"))
        l_Info.Elements.Add(New NLog.Layouts.XmlElement("class", "${gdc:item=class}"))
        l_Info.Elements.Add(New NLog.Layouts.XmlElement("method", "${gdc:item=method}"))
        l_Info.Elements.Add(New NLog.Layouts.XmlElement("methodParams", "${gdc:item=methodParams}"))

        l_Warn.Elements.Add(New NLog.Layouts.XmlElement("time", "${longdate}"))
        l_Warn.Elements.Add(New NLog.Layouts.XmlElement("level", "${level:upperCase=true}"))
        l_Warn.Elements.Add(New NLog.Layouts.XmlElement("message", "${message}"))
        l_Warn.Elements.Add(New NLog.Layouts.XmlElement("class", "${gdc:item=class}"))
        l_Warn.Elements.Add(New NLog.Layouts.XmlElement("method", "${gdc:item=method}"))
        l_Warn.Elements.Add(New NLog.Layouts.XmlElement("methodParams", "${gdc:item=methodParams}"))

        l_Error.Elements.Add(New NLog.Layouts.XmlElement("time", "${longdate}"))
        l_Error.Elements.Add(New NLog.Layouts.XmlElement("level", "${level:upperCase=true}"))
        l_Error.Elements.Add(New NLog.Layouts.XmlElement("message", "${message}"))
        ' format=tostring renders the exception's ToString output, which includes its type,
        ' message and stack trace. A log call made without an exception has nothing to render for
        ' this element.
        l_Error.Elements.Add(New NLog.Layouts.XmlElement("exception", "${exception:format=tostring}"))
        l_Error.Elements.Add(New NLog.Layouts.XmlElement("class", "${gdc:item=class}"))
        l_Error.Elements.Add(New NLog.Layouts.XmlElement("method", "${gdc:item=method}"))
        l_Error.Elements.Add(New NLog.Layouts.XmlElement("methodParams", "${gdc:item=methodParams}"))

        l_Fatal.Elements.Add(New NLog.Layouts.XmlElement("time", "${longdate}"))
        l_Fatal.Elements.Add(New NLog.Layouts.XmlElement("level", "${level:upperCase=true}"))
        l_Fatal.Elements.Add(New NLog.Layouts.XmlElement("message", "${message}"))
        l_Fatal.Elements.Add(New NLog.Layouts.XmlElement("exception", "${exception:format=tostring}"))
        l_Fatal.Elements.Add(New NLog.Layouts.XmlElement("class", "${gdc:item=class}"))
        l_Fatal.Elements.Add(New NLog.Layouts.XmlElement("method", "${gdc:item=method}"))
        l_Fatal.Elements.Add(New NLog.Layouts.XmlElement("methodParams", "${gdc:item=methodParams}"))

        'Add the Layouts to the targets.
        t_Trace.Layout = l_Trace
        t_Debug.Layout = l_Debug
        t_Info.Layout = l_Info
        t_Warn.Layout = l_Warn
        t_Error.Layout = l_Error
        t_Fatal.Layout = l_Fatal


        Dim config As NLog.Config.LoggingConfiguration
        ' Reuses any configuration already set on LogManager, so its targets and rules stay in
        ' place alongside the six added here. A new, empty configuration is created only when none
        ' exists. Assigning it back to LogManager.Configuration below is what makes NLog apply the
        ' added rules.
        If IsNothing(LogManager.Configuration) Then
            config = New NLog.Config.LoggingConfiguration
        Else
            config = LogManager.Configuration
        End If

        ' Minimum and maximum are the same level, so each target receives exactly one level. The
        ' "selnotix*" pattern matches the logger name requested in Log and in the constructor.
        config.AddRule(LogLevel.Trace, LogLevel.Trace, t_Trace, "selnotix*")
        config.AddRule(LogLevel.Debug, LogLevel.Debug, t_Debug, "selnotix*")
        config.AddRule(LogLevel.Info, LogLevel.Info, t_Info, "selnotix*")
        config.AddRule(LogLevel.Warn, LogLevel.Warn, t_Warn, "selnotix*")
        config.AddRule(LogLevel.Error, LogLevel.Error, t_Error, "selnotix*")
        config.AddRule(LogLevel.Fatal, LogLevel.Fatal, t_Fatal, "selnotix*")

        ' Apply config           
        LogManager.Configuration = config

    End Sub

    ''' <summary>
    ''' Creates the log file with a single "&lt;log_mwpdm&gt;" line, but only when the file does not
    ''' exist. A restart therefore appends to the existing file without writing a second header. The
    ''' writer opens in append mode with ASCII encoding. If creating or writing fails, the exception
    ''' is discarded and construction carries on.
    ''' </summary>
    Private Sub WriteInitialLogElement()
        If Not My.Computer.FileSystem.FileExists(FullFileName) Then
            Try
                Dim strW As System.IO.StreamWriter
                strW = My.Computer.FileSystem.OpenTextFileWriter(FullFileName, True, Text.Encoding.ASCII)
                ' In a new file this tag comes first, and the XML elements NLog writes follow it.
                strW.WriteLine("<log_mwpdm>")
                strW.Close()
            Catch ex As Exception

            End Try
        End If
    End Sub

#Region "Trace"
    ''' <summary>
    ''' Logs msg at Trace without setting any context. The class, method and methodParams elements
    ''' show whatever the global context holds at that moment, normally the empty strings left by
    ''' the last overload that reset them.
    ''' </summary>
    Friend Overrides Sub WriteTrace(ByVal msg As String)
        If TraceEnabled Then
            Log.Trace(msg)
        End If
    End Sub

    ''' <summary>
    ''' Sets only methodParams; class and method keep their current values in the context.
    ''' </summary>
    Friend Overrides Sub WriteTrace(ByVal msg As String, ByVal methodParams As String)
        If TraceEnabled Then
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Trace(msg)
            ' Resetting to an empty string keeps this call's parameters from appearing on the next
            ' event that does not supply its own.
            NLog.GlobalDiagnosticsContext.Set("methodParams", "")
        End If
    End Sub

    Friend Overrides Sub WriteTrace(ByVal msg As String, ByVal className As String, ByVal methodName As String)
        If TraceEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            Log.Trace(msg)
            NLog.GlobalDiagnosticsContext.Set("class", "")
            NLog.GlobalDiagnosticsContext.Set("method", "")
        End If
    End Sub

    ''' <summary>
    ''' All three values are set before Log.Trace, so the event written by that call carries them,
    ''' and they are blanked afterwards. The global context is shared by the whole process, so any
    ''' other logging call made between the Set calls and the reset sees these values as well.
    ''' </summary>
    Friend Overrides Sub WriteTrace(ByVal msg As String, ByVal className As String, ByVal methodName As String, ByVal methodParams As String)
        If TraceEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Trace(msg)
            NLog.GlobalDiagnosticsContext.Set("class", "")
            NLog.GlobalDiagnosticsContext.Set("method", "")
            NLog.GlobalDiagnosticsContext.Set("methodParams", "")
        End If
    End Sub

    ''' <summary>
    ''' Marks entry to a method with the message "START" plus the given class, method and parameter
    ''' text, through the four-argument WriteTrace. Nothing is written when trace is disabled.
    ''' </summary>
    Friend Overrides Sub TraceMethodStart(ByVal className As String, ByVal methodName As String, ByVal methodParams As String)
        If TraceEnabled Then
            WriteTrace("START", className, methodName, methodParams)
        End If
    End Sub

    ''' <summary>
    ''' Works like TraceMethodStart but with the message "END". A START and an END event with equal
    ''' class and method values bracket one call in the file.
    ''' </summary>
    Friend Overrides Sub TraceMethodEnd(ByVal className As String, ByVal methodName As String, ByVal methodParams As String)
        If TraceEnabled Then
            WriteTrace("END", className, methodName, methodParams)
        End If
    End Sub
#End Region

#Region "Debug"
    ''' <summary>
    ''' The Debug overloads follow the Trace pattern, guarded by DebugEnabled, and only the Debug
    ''' rule routes their events, to the debug target.
    ''' </summary>
    Friend Overrides Sub WriteDebug(ByVal msg As String)
        If DebugEnabled Then
            Log.Debug(msg)
        End If
    End Sub

    Friend Overrides Sub WriteDebug(ByVal msg As String, ByVal methodParams As String)
        If DebugEnabled Then
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Debug(msg)
            NLog.GlobalDiagnosticsContext.Set("methodParams", "")
        End If
    End Sub

    Friend Overrides Sub WriteDebug(ByVal msg As String, ByVal className As String, ByVal methodName As String)
        If DebugEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            Log.Debug(msg)
            NLog.GlobalDiagnosticsContext.Set("class", "")
            NLog.GlobalDiagnosticsContext.Set("method", "")
        End If
    End Sub

    Friend Overrides Sub WriteDebug(ByVal msg As String, ByVal className As String, ByVal methodName As String, ByVal methodParams As String)
        If DebugEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Debug(msg)
            NLog.GlobalDiagnosticsContext.Set("class", "")
            NLog.GlobalDiagnosticsContext.Set("method", "")
            NLog.GlobalDiagnosticsContext.Set("methodParams", "")
        End If
    End Sub
#End Region

#Region "Info"
    ''' <summary>
    ''' Guarded by InfoEnabled; only the Info rule matches these events, so they reach the file
    ''' through the info target alone.
    ''' </summary>
    Friend Overrides Sub WriteInfo(ByVal msg As String)
        If InfoEnabled Then
            Log.Info(msg)
        End If
    End Sub

    Friend Overrides Sub WriteInfo(ByVal msg As String, ByVal methodParams As String)
        If InfoEnabled Then
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Info(msg)
            NLog.GlobalDiagnosticsContext.Set("methodParams", "") 'Resets GDC
        End If
    End Sub

    Friend Overrides Sub WriteInfo(ByVal msg As String, ByVal className As String, ByVal methodName As String)
        If InfoEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            Log.Info(msg)
            NLog.GlobalDiagnosticsContext.Set("class", "") 'Resets GDC
            NLog.GlobalDiagnosticsContext.Set("method", "") 'Resets GDC
        End If
    End Sub

    Friend Overrides Sub WriteInfo(ByVal msg As String, ByVal className As String, ByVal methodName As String, ByVal methodParams As String)
        If InfoEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Info(msg)
            NLog.GlobalDiagnosticsContext.Set("class", "") 'Resets GDC
            NLog.GlobalDiagnosticsContext.Set("method", "") 'Resets GDC
            NLog.GlobalDiagnosticsContext.Set("methodParams", "") 'Resets GDC
        End If
    End Sub
#End Region

#Region "Warning"
    ''' <summary>
    ''' Guarded by WarnEnabled. Write also reaches this one-argument form for messages that contain
    ''' "WARN" but not "ERROR".
    ''' </summary>
    Friend Overrides Sub WriteWarning(ByVal msg As String)
        If WarnEnabled Then
            Log.Warn(msg)
        End If
    End Sub

    Friend Overrides Sub WriteWarning(ByVal msg As String, ByVal methodParams As String)
        If WarnEnabled Then
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Warn(msg)
            NLog.GlobalDiagnosticsContext.Set("methodParams", "")
        End If
    End Sub

    Friend Overrides Sub WriteWarning(ByVal msg As String, ByVal className As String, ByVal methodName As String)
        If WarnEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            Log.Warn(msg)
            NLog.GlobalDiagnosticsContext.Set("class", "")
            NLog.GlobalDiagnosticsContext.Set("method", "")
        End If
    End Sub

    Friend Overrides Sub WriteWarning(ByVal msg As String, ByVal className As String, ByVal methodName As String, ByVal methodParams As String)
        If WarnEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Warn(msg)
            NLog.GlobalDiagnosticsContext.Set("class", "")
            NLog.GlobalDiagnosticsContext.Set("method", "")
            NLog.GlobalDiagnosticsContext.Set("methodParams", "")
        End If
    End Sub
#End Region

#Region "Error"
    ''' <summary>
    ''' Guarded by ErrorEnabled. Write sends any message containing "ERROR", in any letter case, to
    ''' this one-argument form.
    ''' </summary>
    Friend Overrides Sub WriteError(ByVal msg As String)
        If ErrorEnabled Then
            Log.Error(msg)
        End If
    End Sub

    Friend Overrides Sub WriteError(ByVal msg As String, ByVal methodParams As String)
        If ErrorEnabled Then
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Error(msg)
            NLog.GlobalDiagnosticsContext.Set("methodParams", "")
        End If
    End Sub

    Friend Overrides Sub WriteError(ByVal msg As String, ByVal className As String, ByVal methodName As String)
        If ErrorEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            Log.Error(msg)
            NLog.GlobalDiagnosticsContext.Set("class", "")
            NLog.GlobalDiagnosticsContext.Set("method", "")
        End If
    End Sub

    Friend Overrides Sub WriteError(ByVal msg As String, ByVal className As String, ByVal methodName As String, ByVal methodParams As String)
        If ErrorEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Error(msg)
            NLog.GlobalDiagnosticsContext.Set("class", "")
            NLog.GlobalDiagnosticsContext.Set("method", "")
            NLog.GlobalDiagnosticsContext.Set("methodParams", "")
        End If
    End Sub

    ''' <summary>
    ''' Passing ex as the first argument attaches it to the event, which supplies the exception
    ''' element of the error layout. The overloads without ex have nothing for that element.
    ''' </summary>
    Friend Overrides Sub WriteError(ByVal msg As String, ByVal ex As Exception)
        If ErrorEnabled Then
            Log.Error(ex, msg)
        End If
    End Sub

    Friend Overrides Sub WriteError(ByVal msg As String, ByVal ex As Exception, ByVal methodParams As String)
        If ErrorEnabled Then
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Error(ex, msg)
            NLog.GlobalDiagnosticsContext.Set("methodParams", "")
        End If
    End Sub

    Friend Overrides Sub WriteError(ByVal msg As String, ByVal ex As Exception, ByVal className As String, ByVal methodName As String)
        If ErrorEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            Log.Error(ex, msg)
            NLog.GlobalDiagnosticsContext.Set("class", "")
            NLog.GlobalDiagnosticsContext.Set("method", "")
        End If
    End Sub

    ''' <summary>
    ''' Combines both kinds of context: class, method and parameter text from the global context,
    ''' and the exception attached to the event.
    ''' </summary>
    Friend Overrides Sub WriteError(ByVal msg As String, ByVal ex As Exception, ByVal className As String, ByVal methodName As String, ByVal methodParams As String)
        If ErrorEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Error(ex, msg)
            NLog.GlobalDiagnosticsContext.Set("class", "")
            NLog.GlobalDiagnosticsContext.Set("method", "")
            NLog.GlobalDiagnosticsContext.Set("methodParams", "")
        End If
    End Sub
#End Region

#Region "Fatal"
    ''' <summary>
    ''' Guarded by FatalEnabled. Fatal events go only to the fatal target, whose layout, like the
    ''' error one, includes the exception.
    ''' </summary>
    Friend Overrides Sub WriteFatal(ByVal msg As String)
        If FatalEnabled Then
            Log.Fatal(msg)
        End If
    End Sub

    Friend Overrides Sub WriteFatal(ByVal msg As String, ByVal methodParams As String)
        If FatalEnabled Then
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Fatal(msg)
            NLog.GlobalDiagnosticsContext.Set("methodParams", "")
        End If
    End Sub

    Friend Overrides Sub WriteFatal(ByVal msg As String, ByVal className As String, ByVal methodName As String)
        If FatalEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            Log.Fatal(msg)
            NLog.GlobalDiagnosticsContext.Set("class", "")
            NLog.GlobalDiagnosticsContext.Set("method", "")
        End If
    End Sub

    Friend Overrides Sub WriteFatal(ByVal msg As String, ByVal className As String, ByVal methodName As String, ByVal methodParams As String)
        If FatalEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Fatal(msg)
            NLog.GlobalDiagnosticsContext.Set("class", "")
            NLog.GlobalDiagnosticsContext.Set("method", "")
            NLog.GlobalDiagnosticsContext.Set("methodParams", "")
        End If
    End Sub

    ''' <summary>
    ''' As in the error form, ex is attached to the event so the exception element is filled.
    ''' </summary>
    Friend Overrides Sub WriteFatal(ByVal msg As String, ByVal ex As Exception)
        If FatalEnabled Then
            Log.Fatal(ex, msg)
        End If
    End Sub

    Friend Overrides Sub WriteFatal(ByVal msg As String, ByVal ex As Exception, ByVal methodParams As String)
        If FatalEnabled Then
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Fatal(ex, msg)
            NLog.GlobalDiagnosticsContext.Set("methodParams", "")
        End If
    End Sub

    Friend Overrides Sub WriteFatal(ByVal msg As String, ByVal ex As Exception, ByVal className As String, ByVal methodName As String)
        If FatalEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            Log.Fatal(ex, msg)
            NLog.GlobalDiagnosticsContext.Set("class", "")
            NLog.GlobalDiagnosticsContext.Set("method", "")
        End If
    End Sub

    Friend Overrides Sub WriteFatal(ByVal msg As String, ByVal ex As Exception, ByVal className As String, ByVal methodName As String, ByVal methodParams As String)
        If FatalEnabled Then
            NLog.GlobalDiagnosticsContext.Set("class", className)
            NLog.GlobalDiagnosticsContext.Set("method", methodName)
            NLog.GlobalDiagnosticsContext.Set("methodParams", methodParams)
            Log.Fatal(ex, msg)
            NLog.GlobalDiagnosticsContext.Set("class", "")
            NLog.GlobalDiagnosticsContext.Set("method", "")
            NLog.GlobalDiagnosticsContext.Set("methodParams", "")
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Chooses a level from the message text alone. A message containing "ERROR" goes to
    ''' WriteError, otherwise one containing "WARN" goes to WriteWarning, and anything else goes to
    ''' WriteDebug. The test ignores letter case because the text is upper-cased first. msg must not
    ''' be Nothing, since ToUpper is called on it.
    ''' </summary>
    Friend Overrides Sub Write(ByVal msg As String)
        ' ERROR is tested first, so "Warning: error reading file" is logged as an error. InStr
        ' returns the 1-based position, for example 10 for "ERROR" in "WARNING: ERROR READING
        ' FILE", and 0 when the text is absent.
        If InStr(msg.ToUpper, "ERROR") > 0 Then
            WriteError(msg)
        Else
            ' Here InStr's Integer result is used as a condition: any nonzero position converts to
            ' True, so this matches the > 0 test above. For example, "Disk warning" upper-cases to
            ' a string with "WARN" at position 6, which gives WriteWarning.
            If InStr(msg.ToUpper, "WARN") Then
                WriteWarning(msg)
            Else
                ' Everything else, for example "Started", is logged at Debug and is dropped when
                ' DebugEnabled is false.
                WriteDebug(msg)
            End If
        End If

    End Sub

End Class
