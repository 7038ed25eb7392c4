''' <summary>
''' Logger_Base is an abstract logger that keeps on/off flags for each log level, builds a log file
''' path in the temp folder from the assembly name and a timestamp, reads and writes a small
''' key=value options file, and deletes older log files. The path properties are computed on first
''' read and then cached, so FullFileName fixes FileDir and FileName (and with it the timestamp) for
''' the object's lifetime. SetLogOptionsFile has to run before SetInitialLogDays or
''' SaveLogOptionsToFile, because those read LogOptionsFile. RemoveOldLogs depends on LogDays,
''' FileDir, LogPrefix and FileName to decide which files to delete and which to keep.
''' </summary>
Public MustInherit Class Logger_Base
    Implements ILogger

#Region "Constant Strings"
    ''' <summary>
    ''' SetLogDays accepts only values from minLogDays to maxLogDays, and SetInitialLogDays resets
    ''' to defaultLogDays before it reads the options file.
    ''' </summary>
    Protected Const defaultLogDays = 7
    Protected Const minLogDays = 1
    Protected Const maxLogDays = 30
    ''' <summary>
    ''' GetValueFromFile matches these keys without regard to case, and SaveLogOptionsToFile writes
    ''' the same keys as literal text.
    ''' </summary>
    Protected Const logDaysOpt = "DELETE_LOGS_AFTER_DAYS"
    Protected Const DebugOnOpt = "LOG_DEBUG_AND_TRACE"
    Protected Const InfoOnOpt = "LOG_INFO_AND_WARNINGS"
#End Region

#Region "On/Off Flags"
    ''' <summary>
    ''' Every level starts enabled, and the Enable and Disable methods always switch the flags in
    ''' pairs (Trace with Debug, Info with Warn, Error with Fatal).
    ''' </summary>
    Protected Property TraceEnabled As Boolean = True
    Protected Property DebugEnabled As Boolean = True
    Protected Property InfoEnabled As Boolean = True
    Protected Property WarnEnabled As Boolean = True
    Protected Property ErrorEnabled As Boolean = True
    Protected Property FatalEnabled As Boolean = True
#End Region

#Region "File information"
    Private Property _fileDir As String
    Protected ReadOnly Property FileDir As String
        Get
            ' The value is recomputed only while the cached field is blank, and the folder is
            ' created here so that later writes into it find it present.
            If String.IsNullOrEmpty(_fileDir) Or String.IsNullOrWhiteSpace(_fileDir) Then
                _fileDir = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "DaldeRio_PDM")
                If Not IO.Directory.Exists(Me._fileDir) Then
                    IO.Directory.CreateDirectory(Me._fileDir)
                End If
            End If
            Return _fileDir
        End Get
    End Property

    Private Property _logPrefix As String
    Protected ReadOnly Property LogPrefix As String
        Get
            If String.IsNullOrEmpty(_logPrefix) Or String.IsNullOrWhiteSpace(_logPrefix) Then
                Dim asnm = Reflection.Assembly.GetExecutingAssembly.GetName
                Dim lgPre As String = asnm.Name
                ' The prefix test ignores case, so an assembly named SelnoTix becomes
                ' MWPDM_SelnoTix, while a name that already begins with mwpdm_ is kept as it is.
                If Not lgPre.ToUpper.StartsWith("MWPDM_") Then lgPre = "MWPDM_" + lgPre
                _logPrefix = lgPre
            End If
            Return _logPrefix
        End Get
    End Property

    Private Property _fileName As String
    Protected ReadOnly Property FileName As String
        Get
            If String.IsNullOrEmpty(_fileName) Or String.IsNullOrWhiteSpace(_fileName) Then
                ' The timestamp is taken at first access and gives names of the form
                ' prefix_yyyyMMdd_HHmmss.LOG, which RemoveOldLogs later parses.
                _fileName = Me.LogPrefix + "_" + GetDateTimeString() + ".LOG"
            End If
            Return _fileName
        End Get
    End Property

    Private Property _fullFileName As String
    Friend ReadOnly Property FullFileName As String
        Get
            If String.IsNullOrEmpty(_fullFileName) Or String.IsNullOrWhiteSpace(_fullFileName) Then
                _fullFileName = IO.Path.Combine(Me.FileDir, Me.FileName)
            End If
            Return _fullFileName
        End Get
    End Property
#End Region

#Region "Settings"
    Protected Property _logDays As Integer = defaultLogDays
    Friend ReadOnly Property LogDays As Integer
        Get
            Return _logDays
        End Get
    End Property

    Protected Property LogOptionsFile As String = ""

#End Region

#Region "Shared functions"

    ''' <summary>
    ''' Month, day, hour, minute and second are padded to two digits and the year is not padded,
    ''' which yields yyyyMMdd_HHmmss with the hour on a 0 to 23 clock.
    ''' </summary>
    Friend Function GetDateTimeString() As String Implements ILogger.GetDateTimeString
        Dim yrTxt = Year(Now).ToString
        Dim moTxt = Month(Now).ToString
        Dim dyTxt = Day(Now).ToString
        Dim hrTxt = Hour(Now).ToString
        Dim miTxt = Minute(Now).ToString
        Dim seTxt = Second(Now).ToString
        If moTxt.Length = 1 Then moTxt = "0" + moTxt
        If dyTxt.Length = 1 Then dyTxt = "0" + dyTxt
        If hrTxt.Length = 1 Then hrTxt = "0" + hrTxt
        If miTxt.Length = 1 Then miTxt = "0" + miTxt
        If seTxt.Length = 1 Then seTxt = "0" + seTxt
        Return yrTxt + moTxt + dyTxt + "_" + hrTxt + miTxt + seTxt
    End Function

    Friend Sub EnableDebugLogging() Implements ILogger.EnableDebugLogging
        TraceEnabled = True
        DebugEnabled = True
    End Sub

    Friend Sub DisableDebugLogging() Implements ILogger.DisableDebugLogging
        TraceEnabled = False
        DebugEnabled = False
    End Sub

    Friend Sub EnableInfoAndWarnings() Implements ILogger.EnableInfoAndWarnings
        InfoEnabled = True
        WarnEnabled = True
    End Sub

    Friend Sub DisableInfoAndWarnings() Implements ILogger.DisableInfoAndWarnings
        InfoEnabled = False
        WarnEnabled = False
    End Sub

    Friend Sub EnableErrorLogging() Implements ILogger.EnableErrorLogging
        ErrorEnabled = True
        FatalEnabled = True
    End Sub

    Friend Sub DisableErrorLogging() Implements ILogger.DisableErrorLogging
        ErrorEnabled = False
        FatalEnabled = False
    End Sub

    Friend Sub EnableAllLogging() Implements ILogger.EnableAllLogging
        Me.EnableErrorLogging()
        Me.EnableInfoAndWarnings()
        Me.EnableDebugLogging()
    End Sub

    Friend Sub DisableAllLogging() Implements ILogger.DisableAllLogging
        Me.DisableErrorLogging()
        Me.DisableInfoAndWarnings()
        Me.DisableDebugLogging()
    End Sub
    ''' <summary>
    ''' Only DebugEnabled is tested, which matches TraceEnabled because the two are always switched
    ''' together.
    ''' </summary>
    Friend Function IsDebugLoggingEnabled() As Boolean Implements ILogger.IsDebugLoggingEnabled
        If DebugEnabled Then Return True
        Return False
    End Function
    Friend Function IsInfoLoggingEnabled() As Boolean Implements ILogger.IsInfoLoggingEnabled
        If InfoEnabled Then Return True
        Return False
    End Function
    Friend Sub SetLogOptionsFile(folder As String) Implements ILogger.SetLogOptionsFile
        ' With the prefix MWPDM_SelnoTix this gives MWPDM_SelnoTix_LOG.PAR inside the given
        ' folder.
        LogOptionsFile = IO.Path.Combine(folder, LogPrefix + "_LOG.PAR")
    End Sub
    Friend Sub SetLogDays(days As Integer) Implements ILogger.SetLogDays
        ' Values outside the range are ignored without any signal, so 0 or 31 leaves the current
        ' value unchanged.
        If days <= maxLogDays And days >= minLogDays Then
            _logDays = days
        End If
    End Sub

    Friend Sub SetInitialLogDays()
        _logDays = defaultLogDays
        If IsNothing(LogOptionsFile) Then Exit Sub
        If IO.File.Exists(LogOptionsFile) Then
            ' set number of log days
            Dim logDaysTxt = CStr(GetValueFromFile(LogOptionsFile, logDaysOpt, "="))
            If logDaysTxt <> "" Then
                Dim logDays = 0
                If Integer.TryParse(logDaysTxt, logDays) Then SetLogDays(logDays)
            End If

            ' set on/off parameters
            Dim strOn = CStr(GetValueFromFile(LogOptionsFile, DebugOnOpt, "="))
            ' Any value other than the listed false words enables the level, and that includes a
            ' missing key, which comes back as an empty result. The False written by
            ' SaveLogOptionsToFile matches here after ToUpper.
            Select Case strOn.ToUpper
                Case "0", "FALSE", "F", "NO"
                    DisableDebugLogging()
                Case Else
                    EnableDebugLogging()
            End Select
            strOn = CStr(GetValueFromFile(LogOptionsFile, InfoOnOpt, "="))
            Select Case strOn.ToUpper
                Case "0", "FALSE", "F", "NO"
                    DisableInfoAndWarnings()
                Case Else
                    EnableInfoAndWarnings()
            End Select
        Else
            ' File DNE, turn off debug stuff
            DisableDebugLogging()
            DisableInfoAndWarnings()
        End If

    End Sub
    Friend Sub RemoveOldLogs() Implements ILogger.RemoveOldLogs
        Dim di As New IO.DirectoryInfo(FileDir)
        ' Every file whose name begins with the prefix is a candidate, and that includes the
        ' options file only when it sits in this folder.
        Dim aryFi As IO.FileInfo() = di.GetFiles(LogPrefix & "*")
        Dim fi As IO.FileInfo
        Dim deleteList As New List(Of String)

        For Each fi In aryFi
            Dim fName = fi.Name
            ' Ignore current log file
            If fName.ToUpper = FileName.ToUpper Then Continue For
            Dim extPos As Integer = fName.LastIndexOf(".")
            If extPos > 0 Then
                Dim fname2 As String = fName.Substring(0, extPos)
                ' The stem has to be longer than the prefix plus its underscore, or no date part
                ' remains.
                If fname2.Length > (LogPrefix.Length + 1) Then
                    ' get the date part of the name
                    fname2 = fname2.Substring(LogPrefix.Length + 1)
                    ' For a stem such as prefix_yyyyMMdd_HHmmss, removing the prefix and
                    ' underscore and then keeping 8 characters leaves yyyyMMdd.
                    If fname2.Length > 8 Then fname2 = fname2.Substring(0, 8)
                    Dim dateInt As Integer = 0
                    ' Only an all-digit 8-character date part, the yyyyMMdd stamp from
                    ' GetDateTimeString, is reordered to month/day/year before parsing. Other
                    ' forms are passed to Date.TryParse as they are. Both are read with the
                    ' invariant culture.
                    If fname2.Length = 8 And Integer.TryParse(fname2, dateInt) Then
                        ' newer format
                        Dim yy = fname2.Substring(0, 4)
                        Dim mm = fname2.Substring(4, 2)
                        Dim dd = fname2.Substring(6)
                        fname2 = mm + "/" + dd + "/" + yy
                    End If
                    Dim logDate As Date
                    If Date.TryParse(fname2, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, logDate) Then
                        ' logDate has no time of day, so with LogDays set to 7 a file stamped on
                        ' day D becomes eligible once the current time passes midnight at the
                        ' start of day D+7.
                        If logDate.AddDays(LogDays) < Date.Now Then deleteList.Add(IO.Path.Combine(FileDir, fName))
                    End If
                End If
            End If
        Next
        ' Files are deleted only after the directory scan has finished, and a failed delete (for
        ' example on a locked file) is swallowed so the remaining files are still tried.
        For Each fName As String In deleteList
            Try
                IO.File.Delete(fName)
            Catch ex As Exception
                ' do nothing
            End Try
        Next

    End Sub

    Friend Sub SaveLogOptionsToFile() Implements ILogger.SaveLogOptionsToFile
        Dim sw As IO.StreamWriter = Nothing
        Try
            ' The file is overwritten in ASCII, and if it cannot be opened nothing is saved and no
            ' error is reported.
            sw = New IO.StreamWriter(LogOptionsFile, False, Text.Encoding.ASCII)
        Catch ex As Exception
            sw = Nothing
        End Try
        If Not IsNothing(sw) Then
            ' Boolean.ToString writes True or False, and SetInitialLogDays reads these back, with
            ' False matching its disable case after ToUpper.
            sw.WriteLine("LOG_DEBUG_AND_TRACE=" + DebugEnabled.ToString)
            sw.WriteLine("LOG_INFO_AND_WARNINGS=" + InfoEnabled.ToString)
            sw.WriteLine("DELETE_LOGS_AFTER_DAYS=" + LogDays.ToString)
            sw.Close()
        End If
    End Sub


    ''' <summary>
    ''' GetValueFromFile returns the text after the first separator on the first line whose key
    ''' matches without regard to case, and returns an empty result when there is no match. Tabs
    ''' become spaces, lines are trimmed, and lines that start with ; are skipped. Keys are not
    ''' trimmed, so a line like KEY = v yields the key "KEY " and does not match.
    ''' </summary>
    Private Function GetValueFromFile(fullFileName As String, field As String, sepChar As String)
        Dim returnValue As String = ""
        If IO.File.Exists(fullFileName) Then
            Dim sr As IO.StreamReader = Nothing
            Try
                sr = New IO.StreamReader(fullFileName)
            Catch ex As Exception
                sr = Nothing
            End Try
            If Not IsNothing(sr) Then
                While Not sr.EndOfStream
                    Dim lineIn = sr.ReadLine
                    If lineIn.Length > 0 Then
                        lineIn = lineIn.Replace(Chr(9), " ")
                        lineIn = lineIn.Trim
                        If lineIn.Length > 0 Then
                            If lineIn.Substring(0, 1) <> ";" Then
                                ' not a comment line
                                Dim sepPos As Integer = lineIn.IndexOf(sepChar)
                                ' Requiring sepPos to be greater than 0 rules out an empty key,
                                ' and requiring it to be before the last character rules out an
                                ' empty value, so KEY= alone is skipped.
                                If sepPos > 0 And sepPos < (lineIn.Length - 1) Then
                                    Dim Fld = lineIn.Substring(0, sepPos)
                                    Dim val = lineIn.Substring(sepPos + 1)
                                    If Fld.ToUpper = field.ToUpper Then
                                        returnValue = val
                                        Exit While
                                    End If
                                End If
                            End If
                        End If
                    End If
                End While
                sr.Close()
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' This exposes the accepted range so that callers can validate values before they pass them to
    ''' SetLogDays.
    ''' </summary>
    Friend Function GetMinLogDays() As Integer Implements ILogger.GetMinLogDays
        Return minLogDays
    End Function
    Friend Function GetMaxLogDays() As Integer Implements ILogger.GetMaxLogDays
        Return maxLogDays
    End Function
#End Region
End Class
