' Wraps a PDM host API connection and exposes host options, parameter-file lookups, revision and
' check-in actions, shell commands and file operations to the rest of the program. MwPdmInit and
' MwPdmApp form the root: MwPdmApp builds its connection from MwPdmInit, and the other members
' reach the host's objects through MwPdmApp, which reconnects when the link has dropped. Several
' values (build number, user name, users folder, first revision, default directory, global
' parameters path, running application) are read from the host once and kept in private fields for
' the life of the instance. Parameter lookups read dbwapp.par under the global parameters folder
' line by line. File operations switch the host's Explorer synchronization off around their work
' and back on after it, and some calls force silent mode for a moment and then restore the earlier
' value.
Imports System.IO
Imports System.Text
Imports System.Windows

''' <summary>
''' Wraps the DaldeRio PDM API for this tool. The Initialize and Application objects are
''' created on first use and cached, and most other values read from the host are cached per
''' instance as well.
''' </summary>
Friend Class DaldeRioPdmApi
    ''' <summary>
    ''' Cached Initialize object. It stays Nothing until MwPdmInit is first read. MwPdmApp sets it
    ''' back to Nothing when the connection has dropped, so the next read builds a fresh one.
    ''' </summary>
    Private Property _m_init As MwPDMApi.Initialize
    ''' <summary>
    ''' Creates the Initialize object on first access and returns the cached one afterwards. If the
    ''' constructor throws, the error is logged and Nothing is returned. The field then stays
    ''' Nothing, so the next access tries again. Callers, MwPdmApp included, check the result for
    ''' Nothing before using it.
    ''' </summary>
    Friend ReadOnly Property MwPdmInit() As MwPDMApi.Initialize
        Get
            Dim IsNotSet As Boolean = True
            Try
                IsNotSet = IsNothing(_m_init)
            Catch ex As Exception
                Shared_Code.Log.WriteError("Unable to test if _m_init is nothing", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                IsNotSet = True
            End Try

            If IsNotSet Then
                Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                ' Cleared before the attempt so that a throwing constructor leaves Nothing behind
                ' rather than an earlier object.
                _m_init = Nothing
                Try
                    _m_init = New MwPDMApi.Initialize
                Catch ex As Exception
                    Shared_Code.Log.WriteError("Unable to set _m_init to new MwPdmApi.Initialize object", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                End Try
                Try
                    IsNotSet = IsNothing(_m_init)
                Catch ex As Exception
                    IsNotSet = True
                    Shared_Code.Log.WriteError("Unable to retest if _m_init is nothing", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                End Try
                Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            End If
            Return _m_init
        End Get
    End Property
    ''' <summary>
    ''' Cached Application connection. It is Nothing until a connection succeeds, and it is set back
    ''' to Nothing when a reconnect attempt ends unconnected.
    ''' </summary>
    Private Property _m_app As MwPDMApi.Application
    ''' <summary>
    ''' Returns a connected Application object, creating it on first use with StartConnection2 on
    ''' the name from GetRunningApplication. Each access also checks IsConnected. If the cached
    ''' connection is down, both _m_init and _m_app are discarded, a new Initialize is built through
    ''' MwPdmInit, and one more connection is tried. If that one is also not connected, the field is
    ''' cleared and a fatal entry is logged. Callers can receive Nothing and must not assume a live
    ''' object.
    ''' </summary>
    Friend ReadOnly Property MwPdmApp() As MwPDMApi.Application
        Get
            Dim IsNotSet As Boolean = True
            Try
                IsNotSet = IsNothing(_m_app)
            Catch ex As Exception
                Shared_Code.Log.WriteError("Unable to test if _m_app is nothing", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                IsNotSet = True
            End Try

            If IsNotSet Then
                Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                _m_app = Nothing
                ' Reading MwPdmInit here may itself construct the Initialize object, so the first
                ' access to MwPdmApp sets up both lazy properties in turn.
                If Not IsNothing(MwPdmInit) Then
                    ' The name picks which host session StartConnection2 attaches to. It is ""
                    ' when no known host process was found in the process list.
                    Dim RunningApp As String = GetRunningApplication()
                    Shared_Code.Log.WriteInfo("Running DaldeRio Application [" & RunningApp & "]")
                    Try
                        _m_app = MwPdmInit.StartConnection2(RunningApp, True)
                    Catch ex As Exception
                        Shared_Code.Log.WriteError("Unable to start connection to [" & RunningApp & "]", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                    End Try
                    Try
                        IsNotSet = IsNothing(_m_app)
                    Catch ex As Exception
                        Shared_Code.Log.WriteError("Unable to retest if _m_app is nothing", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        IsNotSet = True
                    End Try
                Else
                    Shared_Code.Log.WriteError("Unable to set MwPdmapp object - MwPdmInit is nothing", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                End If
                Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            End If

            ' The connection test runs on every access, not only right after creation, so a link
            ' lost between two calls is noticed on the next use.
            Dim IsConnected As Boolean = False
            If Not IsNotSet Then
                Try
                    IsConnected = _m_app.IsConnected
                Catch ex As Exception
                    Shared_Code.Log.WriteError("Unable to test if _m_app is connected", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                    IsConnected = False
                End Try
                ' MwPDM Api loses connection if this dll is called from MechManager - at least in some cases.  If this happens we need to re-establish the connection since otherwise everything fails on the MwPdmApi side
                If Not IsConnected Then
                    Shared_Code.Log.WriteDebug("Lost Connection to MwPdmApp object - will try to reset", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                    ' Both fields are cleared so that MwPdmInit on the next line constructs a new
                    ' Initialize instead of returning the one tied to the lost connection.
                    _m_init = Nothing
                    _m_app = Nothing

                    If Not IsNothing(MwPdmInit) Then
                        Dim RunningApp As String = GetRunningApplication()
                        Shared_Code.Log.WriteDebug("Will try to reconnect to [" & RunningApp & "]", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Try
                            _m_app = MwPdmInit.StartConnection2(RunningApp, True)
                        Catch ex As Exception
                            Shared_Code.Log.WriteError("Unable to reconnect to [" & RunningApp & "]", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        End Try
                        Try
                            IsNotSet = IsNothing(_m_app)
                        Catch ex As Exception
                            Shared_Code.Log.WriteError("Unable to test if _m_app is nothing after trying to reconnect", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                            IsNotSet = True
                        End Try
                        If Not IsNotSet Then
                            Try
                                IsConnected = _m_app.IsConnected
                            Catch ex As Exception
                                Shared_Code.Log.WriteError("Unable to retest if _m_app is connected", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                                IsConnected = False
                            End Try
                            ' Only one reconnect attempt is made per access. Clearing the field
                            ' here means the next access starts again from the creation branch and
                            ' tries once more.
                            If Not IsConnected Then
                                IsNotSet = True
                                _m_app = Nothing
                                Shared_Code.Log.WriteFatal("MwPdmApi.dll is not connected and connection cannot be re-established")
                            End If
                        End If
                    Else
                        Shared_Code.Log.WriteError("Unable to set MwPdmapp object - MwPdmInit is nothing", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                    End If

                End If
            Else
                ' Reached when the first connection attempt in this access left _m_app Nothing. No
                ' reconnect is tried in this branch.
                Shared_Code.Log.WriteError("Unable to set MwPdmapp object", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            End If
            ' The message box appears on every access that ends without a connection, not once per
            ' session. It also appears from code paths that run without any other user interface.
            If IsNothing(_m_app) Then
                MessageBox.Show("Attention!!! The MwPdmApi.dll has lost its connection to DaldeRio PDM.  This application will no longer work correctly.  Please restart DaldeRio PDM to continue using this application...")
            End If
            Return _m_app
        End Get
    End Property
    ''' <summary>
    ''' Cached application name, where "" means not yet computed. GetRunningApplication itself
    ''' returns "" when no known process is running, so in that case the process scan is repeated on
    ''' every read.
    ''' </summary>
    Private Property _runningApplication As String = ""
    Friend ReadOnly Property RunningApplication() As String
        Get
            If _runningApplication = "" Then
                _runningApplication = GetRunningApplication()
            End If
            Return _runningApplication
        End Get
    End Property

    ''' <summary>
    ''' Cached host build number, where 0 means not yet read.
    ''' </summary>
    Private Property _mwBuild As Long = 0
    Friend ReadOnly Property MwBuild() As Long
        Get
            If _mwBuild = 0 Then
                Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                ' Only the text before the first space is converted, so an environment value of
                ' "20190301 extra" yields 20190301. A first token that is not a whole number makes
                ' Convert.ToInt64 throw out of this getter, and the field stays 0 for the next
                ' try.
                Dim fld As String = Me.MwPdmApp.PDMSystem.GetEnvironment("DaldeRioPDMVersion")
                Dim bld As String = fld.Split(" ")(0)
                _mwBuild = Convert.ToInt64(bld)
                Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            End If
            Return _mwBuild
        End Get
    End Property
    ''' <summary>
    ''' Cached user name. Empty or whitespace-only text counts as unset, so the option is read again
    ''' on the next access.
    ''' </summary>
    Private Property _myUserName As String

    ''' <summary>
    ''' Reads the MWOPT_USR option once and keeps it. IsNullOrWhiteSpace already covers the empty
    ''' case tested alongside it.
    ''' </summary>
    Friend ReadOnly Property MyUserName As String
        Get
            If String.IsNullOrEmpty(_myUserName) Or String.IsNullOrWhiteSpace(_myUserName) Then
                _myUserName = MwPdmApp.Options.GetOption(MwPDMApi.MWOption.MWOPT_USR)
            End If
            Return _myUserName
        End Get
    End Property
    ''' <summary>
    ''' Cached per-user folder built by MyUsersFolder.
    ''' </summary>
    Private Property _myUsersFolder As String

    ''' <summary>
    ''' Joins the host's users directory with the user name, turning spaces into underscores. For
    ''' example, a users directory of D:\Users and a user name of "Design Lead" give
    ''' D:\Users\Design_Lead. Reading MyUserName here may trigger its own option lookup first.
    ''' </summary>
    Friend ReadOnly Property MyUsersFolder As String
        Get
            If String.IsNullOrEmpty(_myUsersFolder) Or String.IsNullOrWhiteSpace(_myUsersFolder) Then
                Dim SysUsersFolder As String = MwPdmApp.Options.GetOption(MwPDMApi.MWOption.MWOPT_USRS_DIR)
                _myUsersFolder = Path.Combine(SysUsersFolder, MyUserName.Replace(" ", "_"))
            End If
            Return _myUsersFolder
        End Get
    End Property
    ''' <summary>
    ''' Executable name chosen by GetRunningApplication. It is set only as a side effect of that
    ''' scan, so it stays "" until MwPdmApp or RunningApplication has run it.
    ''' </summary>
    Private Property _processIamConnectedTo As String = ""

    Friend ReadOnly Property ProcessIAmConnectedTo As String
        Get
            Return _processIamConnectedTo
        End Get
    End Property
    Private Property _firstRev As String = ""

    ''' <summary>
    ''' Returns the first revision label from GetVeryFirstRev, computed once. GetVeryFirstRev
    ''' returns "00" on its failure paths, and that value is cached like any other.
    ''' </summary>
    Friend ReadOnly Property FirstRev As String
        Get
            If _firstRev = "" Then
                Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                _firstRev = GetVeryFirstRev()
                Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, _firstRev)
            End If
            Return _firstRev
        End Get
    End Property
    Private Property _defaultDir As String = ""
    ''' <summary>
    ''' GetDefaultDirectory falls back to C:\TEMP instead of returning "", so the lookup runs once
    ''' per instance.
    ''' </summary>
    Friend ReadOnly Property DefaultDir As String
        Get
            If _defaultDir = "" Then
                Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                _defaultDir = GetDefaultDirectory()
                Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            End If
            Return _defaultDir
        End Get
    End Property

    Private Property _gpp As String
    ''' <summary>
    ''' Caches the host's global parameters path. The parameter-file readers below call
    ''' GetGlobalParametersPath directly and do not use this cache.
    ''' </summary>
    Friend ReadOnly Property GlobalParametersPath As String
        Get
            If String.IsNullOrEmpty(_gpp) Or String.IsNullOrWhiteSpace(_gpp) Then
                Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                _gpp = MwPdmApp.PDMSystem.GetGlobalParametersPath
                Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, _gpp)
            End If
            Return _gpp
        End Get
    End Property

    ''' <summary>
    ''' Scans the running processes, flags each known host process name, then picks one name by a
    ''' fixed priority: the three CAD hosts in the order tested, then the 64-bit standalone, then
    ''' the 32-bit standalone. As a side effect it sets _processIamConnectedTo. When nothing
    ''' matches, it returns "" but still records the 32-bit standalone executable name. Names are
    ''' compared upper-cased, both with and without ".EXE".
    ''' </summary>
    Private Function GetRunningApplication() As String
        Dim ret As String = ""

        Dim dbw As Boolean = False
        Dim dbi As Boolean = False
        Dim dbs As Boolean = False
        Dim dba As Boolean = False
        Dim dbam64 As Boolean = False

        ' Exceptions while enumerating are swallowed. Flags set before the failure still count
        ' toward the choice below.
        Try
            For Each proc As Process In Process.GetProcesses
                Select Case proc.ProcessName.ToUpper
                    Case "DBWALONE", "DBWALONE.EXE"
                        dba = True
                    Case "DBWALONE64", "DBWALONE64.EXE"
                        dbam64 = True
                    Case "SLDWORKS", "SLDWORKS.EXE"
                        dbw = True
                    Case "INVENTOR", "INVENTOR.EXE"
                        dbi = True
                    Case "EDGE", "EDGE.EXE"
                        dbs = True
                End Select
            Next
        Catch ex As Exception

        End Try
        ' Order of this chain sets the priority. If a CAD host and a standalone process are both
        ' running, the CAD host is chosen.
        If dbw Then
            ret = "DBWorks"
            _processIamConnectedTo = "SLDWORKS.EXE"
        ElseIf dbi Then
            ret = "DBInventor"
            _processIamConnectedTo = "INVENTOR.EXE"
        ElseIf dbs Then
            ret = "DBSolidEdge"
            _processIamConnectedTo = "EDGE.EXE"
        ElseIf dbam64 Then
            ret = "DBWorks Standalone"
            _processIamConnectedTo = "DBWALONE64.EXE"
        ElseIf dba Then
            ret = "DBWorks Standalone"
            _processIamConnectedTo = "DBWALONE.EXE"
        Else
            _processIamConnectedTo = "DBWALONE.EXE"
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Nothing is set up here. The properties above create their state on first access.
    ''' </summary>
    Friend Sub New()

    End Sub
    ''' <summary>
    ''' When host option MWOPT_USE_DBDIR is "1", returns the first NO_DB_DIRECTORY entry from
    ''' dbwapp.par. Otherwise it returns the file directory of the most recently created document in
    ''' the database. If either path yields "", the result is C:\TEMP.
    ''' </summary>
    Friend Function GetDefaultDirectory() As String
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
        Dim ret As String = ""
        Dim DirOpt91 = Me.MwPdmApp.Options.GetOption(MwPDMApi.MWOption.MWOPT_USE_DBDIR)
        If DirOpt91.ToString = "1" Then
            Dim dirList As List(Of String) = GetParValues("NO_DB_DIRECTORY")
            If dirList.Count > 0 Then
                ret = dirList(0)
            End If
        Else
            ' Table and field names come from Shared_Code.Localize, so the query follows the
            ' localized schema. TOP 1 with descending creation date picks the newest document row.
            Dim SQL As String = "SELECT TOP 1 " & Shared_Code.Localize.FileDirectoryField & " FROM " & Shared_Code.Localize.DocTable & " ORDER BY " & Shared_Code.Localize.CreationDateField & " DESC"
            ret = Shared_Code.DBConnection.GetValue(SQL, False)
        End If
        If ret = "" Then ret = "C:\TEMP"
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, ret)
        Return ret
    End Function

    ''' <summary>
    ''' Reads dbwapp.par from the global parameters folder as ASCII and returns every value whose
    ''' key matches field, ignoring case, in file order with duplicates kept. It returns an empty
    ''' list when the folder or file is missing or cannot be opened. Each line has tabs turned into
    ''' spaces and is trimmed; blank lines and lines starting with ";" are skipped. The key is the
    ''' text before the first space, and the value is the rest with only trailing spaces removed.
    ''' </summary>
    Friend Function GetParValues(ByVal field As String) As List(Of String)
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, field)
        Dim ret As New List(Of String)
        Dim pdf As String = MwPdmApp.PDMSystem.GetGlobalParametersPath
        If Not My.Computer.FileSystem.DirectoryExists(pdf) Then
            Shared_Code.Log.WriteError("Unable to locate global parameters path " & pdf, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return ret
        End If
        ' A backslash is added only when missing, so both "X:\Par" and "X:\Par\" become
        ' X:\Par\dbwapp.par.
        If Right(pdf, 1) <> "\" Then pdf &= "\"
        Dim parf As String = pdf & "dbwapp.par"

        If Not My.Computer.FileSystem.FileExists(parf) Then
            Shared_Code.Log.WriteError("Par file does not exist: " & parf, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return ret
        End If
        Dim reader As StreamReader
        Try
            reader = My.Computer.FileSystem.OpenTextFileReader(parf, System.Text.Encoding.ASCII)
        Catch ex As Exception
            Shared_Code.Log.WriteError("Unable to read par file: " & parf, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return ret
        End Try
        ' sb only builds the pipe-joined text for the trace entry; the returned list is ret.
        Dim sb As New StringBuilder("")
        Do While Not reader.EndOfStream
            Dim item As String = reader.ReadLine
            If item.Length > 0 Then
                item = Replace(item, vbTab, " ")
                item = item.Trim
                If item.Length > 0 AndAlso item.Substring(0, 1) <> ";" Then
                    ' InStr is 1-based, so spaceLoc - 1 is the key length and Substring(spaceLoc)
                    ' starts just after the first space. For "KEY   D:\Work", the key is "KEY" and
                    ' the value is "  D:\Work", because extra separating spaces stay at the front
                    ' of the value. Lines with no space at all are ignored.
                    Dim spaceLoc As Integer = InStr(item, " ")
                    If spaceLoc > 0 Then
                        Dim par As String = item.Substring(0, spaceLoc - 1)
                        Dim val As String = item.Substring(spaceLoc)
                        par = par.Trim
                        val = val.TrimEnd
                        If par.ToUpper = field.ToUpper Then
                            If ret.Count = 0 Then
                                sb.Append(val)
                            Else
                                sb.Append("|" & val)
                            End If
                            ret.Add(val)
                        End If
                    End If
                End If
            End If
        Loop
        reader.Close()
        reader = Nothing
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, field & "|" & sb.ToString)
        Return ret
    End Function
    ''' <summary>
    ''' Asks the host for the named option with silent mode forced to "1", then puts back the
    ''' previous silent-mode value. If the host throws or returns "", it falls back to the first
    ''' matching entry in dbwapp.par through GetAllOptions, so a result of "" means neither source
    ''' had a value.
    ''' </summary>
    Friend Function GetOption(ByVal field As String) As String
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, field)
        Dim ret As String = ""
        Dim silentMode As String = Me.MwPdmApp.Options.GetOption(MwPDMApi.MWOption.MWOPT_SILENT_MODE)
        ' The restore below sits after the Try block, so silent mode is reset whether or not
        ' GetOptionByName throws.
        MwPdmApp.Options.SetOption(MwPDMApi.MWOption.MWOPT_SILENT_MODE, "1")
        Try
            ret = MwPdmApp.Options.GetOptionByName(field)
        Catch ex As Exception
            ret = ""
            Shared_Code.Log.WriteError("Unable to get option: " & field, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
        End Try
        MwPdmApp.Options.SetOption(MwPDMApi.MWOption.MWOPT_SILENT_MODE, silentMode)
        If ret = "" Then
            Dim optList As List(Of String) = GetAllOptions(field)
            If optList.Count > 0 Then
                ret = optList(0)
            End If
        End If
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, field & "|" & ret)
        Return ret
    End Function
    ''' <summary>
    ''' Passes the name and value straight to the host. Unlike GetOption, silent mode is not changed
    ''' here.
    ''' </summary>
    Friend Sub SetOption(ByVal optName As String, ByVal val As String)
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, optName & "|" & val)
        MwPdmApp.Options.SetOptionByName(optName, val)
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, optName & "|" & val)
    End Sub
    ''' <summary>
    ''' Returns every value for a key in dbwapp.par, like GetParValues, but parses lines more
    ''' loosely. Tabs are not replaced, ";" lines are not skipped, the value is trimmed on both
    ''' sides, and the file uses the reader's default encoding. It returns an empty list when the
    ''' global parameters path is "", the file is missing, or opening fails.
    ''' </summary>
    Friend Function GetAllOptions(ByVal field As String) As List(Of String)
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, field)
        Dim ret As New List(Of String)
        Dim pdf As String = MwPdmApp.PDMSystem.GetGlobalParametersPath
        Dim sb As New StringBuilder("")
        If pdf <> "" Then
            If Right(pdf, 1) <> "\" Then pdf &= "\"
            Dim parf As String = pdf & "dbwapp.par"
            If My.Computer.FileSystem.FileExists(parf) Then
                Dim reader As StreamReader = Nothing
                Dim hadError As Boolean = False
                Try
                    reader = My.Computer.FileSystem.OpenTextFileReader(parf)
                Catch ex As Exception
                    hadError = True
                    Shared_Code.Log.WriteError("Unable to read par file: " & parf, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                End Try
                If Not hadError Then
                    Do While Not reader.EndOfStream
                        Dim item As String = reader.ReadLine
                        ' Because lines are not trimmed first, a line with a leading space such as
                        ' " KEY VAL" gets spaceLoc 1 and an empty key, so it matches only an empty
                        ' field.
                        Dim spaceLoc As Long = InStr(item, " ")
                        If spaceLoc > 0 Then
                            Dim par As String = item.Substring(0, spaceLoc - 1)
                            Dim val As String = item.Substring(spaceLoc)
                            par = par.Trim
                            val = val.Trim
                            If par.ToUpper = field.ToUpper Then
                                If ret.Count = 0 Then
                                    sb.Append(val)
                                Else
                                    sb.Append("|" & val)
                                End If
                                ret.Add(val)
                            End If
                        End If
                    Loop
                    reader.Close()
                End If
            Else
                Shared_Code.Log.WriteError("Unable to find par file: " & parf, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            End If
        Else
            Shared_Code.Log.WriteError("Unable to get global parameters path", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
        End If
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, sb.ToString)
        Return ret
    End Function
    ''' <summary>
    ''' Returns the user group only when the ACL server option is "1"; otherwise it returns ""
    ''' without touching the DBWArm object.
    ''' </summary>
    Friend Function GetDBWarmGroup() As String
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
        Dim ret As String = ""
        If MwPdmApp.Options.GetOption(MwPDMApi.MWOption.MWOPT_USE_ACL_SERVER).ToString = "1" Then
            ret = MwPdmApp.DBWArm.GetUserGroup
        End If
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, ret)
        Return ret
    End Function


    ''' <summary>
    ''' Finds the first revision label, defaulting to "00". With the advanced revision option set to
    ''' "1", it reads ADV_REVISION.PAR from the par folder as key=value lines. It returns the first
    ''' comma-separated entry of the first enabled phase (A, then B, then C) whose list is not
    ''' empty. Otherwise it returns the first meaningful line of Revision.lst in the list folder. A
    ''' missing folder or file, or an open error, returns "00".
    ''' </summary>
    Private Function GetVeryFirstRev() As String
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
        Dim ret As String = "00"
        If MwPdmApp.Options.GetOption(MwPDMApi.MWOption.MWOPT_USE_ADVRML).ToString = "1" Then
            Dim parf As String = MwPdmApp.Options.GetOption(MwPDMApi.MWOption.MWOPT_PARFOLDER)
            If parf = "" Then
                Shared_Code.Log.WriteError("Unable to find par folder: " & parf, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                Return ret
            End If
            If Right(parf, 1) <> "\" Then parf &= "\"
            Dim revParf As String = parf & "ADV_REVISION.PAR"
            If Not My.Computer.FileSystem.FileExists(revParf) Then
                Shared_Code.Log.WriteError("Unable to find par file: " & revParf, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                Return ret
            End If
            ' Each phase counts as enabled unless its flag appears with a value other than "1".
            Dim revPhaseAEnabled As Boolean = True
            Dim revPhaseBEnabled As Boolean = True
            Dim revPhaseCEnabled As Boolean = True
            Dim revListA As String = ""
            Dim revListB As String = ""
            Dim revListC As String = ""

            Dim reader As StreamReader
            Try
                reader = My.Computer.FileSystem.OpenTextFileReader(revParf, System.Text.Encoding.ASCII)
            Catch ex As Exception
                Shared_Code.Log.WriteError("Unable to read par file: " & revParf, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                Return ret
            End Try
            Do While Not reader.EndOfStream
                Dim item As String = reader.ReadLine
                If item.Length > 0 Then
                    item = Replace(item, vbTab, " ")
                    item = item.Trim
                    If item.Length > 0 AndAlso item.Substring(0, 1) <> ";" Then
                        Dim equalLoc As Long = InStr(item, "=")
                        ' The test equalLoc < item.Length requires "=" not to be the last
                        ' character. A line like "REV_PHASE_A=" is therefore skipped and leaves
                        ' that phase at its default.
                        If equalLoc > 0 And equalLoc < item.Length Then
                            ' Split cuts at every "=", and only the first two parts are used, so a
                            ' value that contains "=" is cut short. The key is not trimmed, so
                            ' "REV_PHASE_A = 1" has the key "REV_PHASE_A " and matches no case.
                            Dim spl As String() = Split(item, "=")
                            If UBound(spl) > 0 Then
                                Dim par As String = spl(0)
                                Dim val As String = spl(1)
                                Select Case par.ToUpper
                                    Case "REV_PHASE_A".ToUpper
                                        If val = "1" Then
                                            revPhaseAEnabled = True
                                        Else
                                            revPhaseAEnabled = False
                                        End If
                                    Case "REV_PHASE_B".ToUpper
                                        If val = "1" Then
                                            revPhaseBEnabled = True
                                        Else
                                            revPhaseBEnabled = False
                                        End If
                                    Case "REV_PHASE_C".ToUpper
                                        If val = "1" Then
                                            revPhaseCEnabled = True
                                        Else
                                            revPhaseCEnabled = False
                                        End If
                                    Case "REV_SEPARATOR".ToUpper
                                    Case "RevisionListA".ToUpper
                                        revListA = val
                                    Case "RevisionListB".ToUpper
                                        revListB = val
                                    Case "RevisionListC".ToUpper
                                        revListC = val
                                End Select
                            End If
                        End If
                    End If
                End If
            Loop
            reader.Close()
            reader = Nothing
            ' Example: with REV_PHASE_A=0, RevisionListA=1,2 and RevisionListB=A,B,C, phase A is
            ' disabled, so the result is "A" from list B. If no enabled phase has a list, the
            ' result stays "00".
            If revPhaseAEnabled And revListA <> "" Then
                ret = Split(revListA, ",")(0)
            ElseIf revPhaseBEnabled And revListB <> "" Then
                ret = Split(revListB, ",")(0)
            ElseIf revPhaseCEnabled And revListC <> "" Then
                ret = Split(revListC, ",")(0)
            End If
        Else
            ' List-file branch, used when advanced revision handling is off. Existence is not
            ' checked first, so a missing Revision.lst shows up as an open error and returns "00".
            Dim lstf As String = MwPdmApp.Options.GetOption(MwPDMApi.MWOption.MWOPT_LST_FOLDER)
            If lstf = "" Then
                Shared_Code.Log.WriteError("Unable to find lst folder: " & lstf, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                Return ret
            End If
            If Right(lstf, 1) <> "\" Then lstf &= "\"
            Dim revLstf As String = lstf & "Revision.lst"
            Dim reader As StreamReader
            Try
                reader = My.Computer.FileSystem.OpenTextFileReader(revLstf, System.Text.Encoding.ASCII)
            Catch ex As Exception
                Shared_Code.Log.WriteError("Unable to read LST file: " & revLstf, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                Return ret
            End Try
            ' Only the first line that is not blank and not a ";" comment is taken. The rest of
            ' the file is not read.
            Do While Not reader.EndOfStream
                Dim item As String = reader.ReadLine
                If item.Length > 0 Then
                    item = Replace(item, vbTab, " ")
                    item = item.Trim
                    If item.Length > 0 AndAlso item.Substring(0, 1) <> ";" Then
                        ret = item
                        Exit Do
                    End If
                End If
            Loop
            reader.Close()
            reader = Nothing
        End If
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, ret)
        Return ret
    End Function

    ''' <summary>
    ''' Maps the host language enum to a two-letter code. Any language not listed here, English
    ''' included, yields "EN".
    ''' </summary>
    Friend Function GetLang() As String
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
        Dim ret As String = "EN"
        Dim sysLang = Me.MwPdmApp.PDMSystem.GetLang()
        Select Case sysLang
            Case MwPDMApi.MWLang.MWLANG_CASTILLIAN
                ret = "ES"
            Case MwPDMApi.MWLang.MWLANG_ITALIAN
                ret = "IT"
            Case MwPDMApi.MWLang.MWLANG_FRENCH
                ret = "FR"
            Case MwPDMApi.MWLang.MWLANG_GERMAN
                ret = "DE"
        End Select
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, ret)
        Return ret
    End Function
    ''' <summary>
    ''' Passes the document UID to the host as a decimal string.
    ''' </summary>
    Friend Sub CallIncrementRevisionState(ByVal DocUid As Long)
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, DocUid.ToString)
        MwPdmApp.Revision.IncrementRevisionState(DocUid.ToString)
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, DocUid.ToString)
    End Sub
    ''' <summary>
    ''' Tries to bring the document to the checked-in state and reports whether it got there. A new
    ''' or empty state has its revision state incremented, and a checked-out state is checked in;
    ''' other states are left as they are. The state is then read again from the database, and the
    ''' method returns True only when it equals the localized checked-in state, ignoring case.
    ''' </summary>
    Friend Function GetCheckedIn(ByVal DocUid As Long) As Boolean
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, DocUid.ToString)
        Dim CurState As String = Shared_Code.DBConnection.QueryDocumentTable(DocUid, Shared_Code.Localize.StateField)
        ' An empty state is handled the same as a new document.
        If CurState.ToUpper = Shared_Code.Localize.NewState.ToUpper Or CurState = "" Then
            CallIncrementRevisionState(DocUid)
        ElseIf CurState.ToUpper = Shared_Code.Localize.CheckedOutState.ToUpper Then
            MwPdmApp.Revision.CheckIn(DocUid.ToString)
        End If
        ' Need to recheck state - in case state was increased
        CurState = Shared_Code.DBConnection.QueryDocumentTable(DocUid, Shared_Code.Localize.StateField)
        Dim ret As Boolean = False
        If CurState.ToUpper = Shared_Code.Localize.CheckedInState.ToUpper Then
            ret = True
        End If
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, DocUid.ToString & "|" & ret.ToString)
        Return ret
    End Function


    ''' <summary>
    ''' Opens the host's tree window for one document through CommandShell. It uses TREE_WC when
    ''' parentTree is True and TREE_ASSY otherwise, with the UID and "1" as parameters. It requires
    ''' MwBuild of at least 20181115; older builds are only logged. Failures are logged rather than
    ''' raised, and the caller gets no result.
    ''' </summary>
    Friend Sub ShowTreeInExternalWindow(ByVal docUid As Long, Optional parentTree As Boolean = False)
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, docUid.ToString & "|" & parentTree.ToString)
        If MwBuild >= 20181115 Then
            Dim shellRes As MwPDMApi.ShellResult = Nothing
            Dim parameters(1) As String
            parameters(0) = docUid.ToString
            parameters(1) = "1"
            Dim error_call_shell As Boolean = False
            Try
                If parentTree Then
                    shellRes = MwPdmApp.Commands.CommandShell(MwPDMApi.MWCmd.Tree.TREE_WC, parameters)
                Else
                    shellRes = MwPdmApp.Commands.CommandShell(MwPDMApi.MWCmd.Tree.TREE_ASSY, parameters)
                End If
            Catch ex As Exception
                Shared_Code.Log.WriteError("Unable to create parent/child tree", ex)
                error_call_shell = True
            End Try
            ' Checks run only when the call did not throw. A Nothing result and a result whose Ok
            ' is False are logged separately.
            If Not error_call_shell Then
                If Not IsNothing(shellRes) Then
                    If Not shellRes.Ok Then
                        Shared_Code.Log.WriteError("Unable to create parent/child tree: shell result is false")
                    End If
                Else
                    Shared_Code.Log.WriteError("Unable to create parent/child tree: shell result is nothing")
                End If
            End If
        Else
            Shared_Code.Log.WriteError("Unable to create parent/child tree: build is too old: " & MwBuild.ToString)
        End If
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, docUid.ToString & "|" & parentTree.ToString)
    End Sub


    ''' <summary>
    ''' Takes the host's current working-set query and replaces everything before the first " FROM "
    ''' with a SELECT of the UID field. It runs the new query and returns the UIDs joined with
    ''' commas, or "" when there are no rows. For example, "SELECT A,B FROM T WHERE X=1" becomes
    ''' "SELECT &lt;uid field&gt; FROM T WHERE X=1".
    ''' </summary>
    Friend Function GetWorkingSetUids() As String
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
        Dim ret As String = ""
        Dim wsQuery As String = MwPdmApp.WorkingSet.GetCurrentWSQuery
        ' IndexOf here is case-sensitive and needs spaces on both sides of FROM. If they are not
        ' found, fromLoc is -1 and the Substring call below throws.
        Dim fromLoc As Integer = wsQuery.IndexOf(" FROM ")
        Dim newQuery As String = "SELECT " & Shared_Code.Localize.UidField & " " & wsQuery.Substring(fromLoc)
        Dim wsUids As List(Of String) = Shared_Code.DBConnection.GetAllValues(newQuery, False)
        If wsUids.Count > 0 Then
            Dim sb As New StringBuilder("")
            For Each uid As String In wsUids
                If sb.ToString = "" Then
                    sb.Append(uid)
                Else
                    sb.Append("," & uid)
                End If
            Next
            ret = sb.ToString
        End If

        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, ret)
        Return ret
    End Function
    ''' <summary>
    ''' Uses the host's file check rather than System.IO, so the answer reflects what the host API
    ''' reports for that path.
    ''' </summary>
    Friend Function FileExists(ByVal fullFileName As String) As Boolean
        Return MwPdmApp.File.FileExists(fullFileName)
    End Function
    ''' <summary>
    ''' Returns every value for a key in dbwapp.par using the same line handling as GetParValues,
    ''' but with values trimmed on both sides. It returns an empty list when the path is "", the
    ''' file is missing, or opening fails. The trace entry records only the number of values found.
    ''' </summary>
    Friend Function GetAllOptionValues(ByVal optName As String) As List(Of String)
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, optName)
        Dim ret As New List(Of String)
        Dim pdf As String = MwPdmApp.PDMSystem.GetGlobalParametersPath
        If pdf <> "" Then
            If Right(pdf, 1) <> "\" Then pdf &= "\"
            Dim parf As String = pdf & "dbwapp.par"
            If My.Computer.FileSystem.FileExists(parf) Then
                Dim reader As StreamReader
                Try
                    reader = My.Computer.FileSystem.OpenTextFileReader(parf)
                Catch ex As Exception
                    Shared_Code.Log.WriteError("Unable to open dbwapp.par file: " & parf, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                    reader = Nothing
                End Try
                If Not IsNothing(reader) Then
                    Do While Not reader.EndOfStream
                        Dim item As String = reader.ReadLine
                        If item.Length > 0 Then
                            item = Replace(item, vbTab, " ")
                            item = item.Trim
                            If item.Length > 0 AndAlso item.Substring(0, 1) <> ";" Then
                                Dim spaceLoc As Long = InStr(item, " ")
                                If spaceLoc > 0 And spaceLoc < item.Length Then
                                    Dim par As String = item.Substring(0, spaceLoc - 1)
                                    Dim val As String = item.Substring(spaceLoc)
                                    par = par.Trim
                                    val = val.Trim
                                    If par.ToUpper = optName.ToUpper Then
                                        ret.Add(val)
                                    End If
                                End If
                            End If
                        End If
                    Loop
                    reader.Close()
                    reader = Nothing
                End If
            Else
                Shared_Code.Log.WriteError(" Unable to find dbwapp.par file: " & parf, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            End If
        Else
            Shared_Code.Log.WriteError("Unable to get global parameters path", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
        End If
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, optName & "|" & ret.Count)
        Return ret
    End Function
    ''' <summary>
    ''' Runs the host shell command with "0" to turn Explorer synchronization off. Exceptions and a
    ''' False result are logged, not thrown. EnableFileSynchronization is the matching call that
    ''' turns it back on.
    ''' </summary>
    Friend Sub DisableFileSynchronization()
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)

        Dim ShellRes As MwPDMApi.ShellResult = Nothing
        Dim cmdParams(0) As String
        cmdParams(0) = "0"
        Try
            ShellRes = MwPdmApp.CommandShell("EnableDisableDBWAclServerWindowsExplorerSynchronization", cmdParams)
        Catch ex As Exception
            Shared_Code.Log.WriteError("Unable to run shell command: EnableDisableDBWAclServerWindowsExplorerSynchronization", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            ShellRes = Nothing
        End Try
        If Not IsNothing(ShellRes) Then
            If Not ShellRes.Ok Then
                Shared_Code.Log.WriteError("Shell command returns false: EnableDisableDBWAclServerWindowsExplorerSynchronization", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                ShellRes = Nothing
            End If
        End If

        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
    End Sub
    ''' <summary>
    ''' Runs the same host command with "1" to turn synchronization back on. FolderExists and
    ''' CreateFolder bracket their host calls between these two methods.
    ''' </summary>
    Friend Sub EnableFileSynchronization()
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)

        Dim ShellRes As MwPDMApi.ShellResult = Nothing
        Dim cmdParams(0) As String
        cmdParams(0) = "1"
        Try
            ShellRes = MwPdmApp.CommandShell("EnableDisableDBWAclServerWindowsExplorerSynchronization", cmdParams)
        Catch ex As Exception
            Shared_Code.Log.WriteError("Unable to run shell command: EnableDisableDBWAclServerWindowsExplorerSynchronization", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            ShellRes = Nothing
        End Try
        If Not IsNothing(ShellRes) Then
            If Not ShellRes.Ok Then
                Shared_Code.Log.WriteError("Shell command returns false: EnableDisableDBWAclServerWindowsExplorerSynchronization", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                ShellRes = Nothing
            End If
        End If

        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
    End Sub
    ''' <summary>
    ''' Returns False when the source is missing in the host's view, or when the target exists and
    ''' okOverwrite is False. Otherwise it turns synchronization off, copies through the host, and
    ''' turns synchronization on again whatever the copy result. It returns True only when the copy
    ''' reported success and the target now exists. The return type is Object, but every path
    ''' returns a Boolean.
    ''' </summary>
    Friend Function CopyFile(ByVal fromFile As String, ByVal toFile As String, Optional ByVal okOverwrite As Boolean = False) As Object
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, fromFile & "|" & toFile & "|" & okOverwrite.ToString)
        If Not MwPdmApp.File.FileExists(fromFile) Then
            Return False
        End If
        If Not okOverwrite Then
            If MwPdmApp.File.FileExists(toFile) Then
                Return False
            End If
        End If
        Dim AcLocked As Boolean = False
        ' The fourth FileCopy argument is True when the ACL server option is "1".
        If MwPdmApp.Options.GetOption(MwPDMApi.MWOption.MWOPT_USE_ACL_SERVER).ToString = "1" Then
            AcLocked = True
        End If

        Dim ShellRes As MwPDMApi.ShellResult = Nothing
        Dim cmdParams(0) As String
        cmdParams(0) = "0"
        Try
            ShellRes = MwPdmApp.CommandShell("EnableDisableDBWAclServerWindowsExplorerSynchronization", cmdParams)
        Catch ex As Exception
        End Try
        Dim FileCopySuccessful As Boolean = False
        Try
            FileCopySuccessful = MwPdmApp.File.FileCopy(fromFile, toFile, okOverwrite, AcLocked)
        Catch ex As Exception
            FileCopySuccessful = False
        End Try
        ' Synchronization is re-enabled before any failure return, so a failed or throwing copy
        ' does not leave it switched off.
        cmdParams(0) = "1"
        Try
            ShellRes = MwPdmApp.CommandShell("EnableDisableDBWAclServerWindowsExplorerSynchronization", cmdParams)
        Catch ex As Exception
        End Try
        If Not FileCopySuccessful Then
            Return False
        End If
        ' The target is checked again even after FileCopy reported success, and a missing target
        ' still gives False.
        If Not MwPdmApp.File.FileExists(toFile) Then
            Return False
        Else
            Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, fromFile & "|" & toFile & "|" & okOverwrite.ToString & "|TRUE")
            Return True
        End If
    End Function
    ''' <summary>
    ''' Logs the command and its pipe-joined parameters, forces SILENT_MODE to "1" by name, runs the
    ''' command, then restores the earlier value. It returns True only when the call did not throw
    ''' and returned a result whose Ok is True. A Nothing parameters array makes the For Each loop
    ''' throw before anything runs.
    ''' </summary>
    Friend Function CallCommandShell(ByVal cmd As String, ByVal parameters() As String) As Boolean
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, cmd)
        Dim ret As Boolean = True
        Dim parList As New StringBuilder("")
        For Each par As String In parameters
            If parList.ToString = "" Then
                parList.Append(par)
            Else
                parList.Append("|" & par)
            End If
        Next
        Shared_Code.Log.WriteDebug("About to call DBWShell command " & cmd & " with parameters " & parList.ToString)
        ' GetOption can fall back to dbwapp.par, so the value restored afterwards may come from
        ' that file when the host reports "".
        Dim OrigSilentMode As String = GetOption("SILENT_MODE")
        SetOption("SILENT_MODE", "1")
        Dim retShellRes As MwPDMApi.ShellResult = Nothing
        Try
            retShellRes = MwPdmApp.CommandShell(cmd, parameters)
        Catch ex As Exception
            ret = False
            Shared_Code.Log.WriteError("Exception running DBWShell command " & cmd, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
        End Try
        SetOption("SILENT_MODE", OrigSilentMode)
        If ret Then
            If Not IsNothing(retShellRes) Then
                If Not retShellRes.Ok Then
                    ret = False
                    Shared_Code.Log.WriteError("DBWShell command " & cmd & " returned false", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                End If
            Else
                ret = False
                Shared_Code.Log.WriteError("DBWShell command " & cmd & " returned nothing", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            End If
        End If
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, cmd & "|" & ret.ToString)
        Return ret
    End Function

    ''' <summary>
    ''' The script name is relative to the host's list folder. If the file is not there, the method
    ''' returns False without logging. Otherwise it runs RUN_SCRIPT with the name as the only
    ''' parameter and returns True only when the shell result is Ok.
    ''' </summary>
    Friend Function ExecuteCustomScript(ByVal file As String) As Boolean
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, file)
        Dim lstDir As String = MwPdmApp.Options.GetOption(MwPDMApi.MWOption.MWOPT_LST_FOLDER)
        If Right(lstDir, 1) <> "\" Then lstDir &= "\"

        If Not My.Computer.FileSystem.FileExists(lstDir & file) Then
            Return False
        End If
        Dim parameters(0) As String
        parameters(0) = file
        Dim shellResult As MwPDMApi.ShellResult
        Try
            shellResult = MwPdmApp.Commands.CommandShell(MwPDMApi.MWCmd.PDMSystem.RUN_SCRIPT, parameters)
        Catch ex As Exception
            Shared_Code.Log.WriteError("Unable to execute script: " & file, ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return False
        End Try
        If Not IsNothing(shellResult) Then
            If Not shellResult.Ok Then
                Shared_Code.Log.WriteError("Unable to execute script: " & file & ". Shell result is false", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                Return False
            Else
                Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, file & "|TRUE")
                Return True
            End If
        Else
            Shared_Code.Log.WriteError("Unable to execute script: " & file & ". Shell result is nothing", Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Shows the host's file dialog starting at root, or at "C:" when root is "" or not an existing
    ''' directory. It returns whatever the dialog returns.
    ''' </summary>
    Friend Function SelectFile(root As String, filter As String, Optional ByVal title As String = "Select a file") As String
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, root & "|" & filter)
        Dim searchRoot As String = root
        If root = "" Or Not My.Computer.FileSystem.DirectoryExists(root) Then
            searchRoot = "C:"
        End If
        Dim sel As String = MwPdmApp.UserInterface.SelectFile(searchRoot, filter, title)
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, root & "|" & filter & "|" & sel)
        Return sel
    End Function
    ''' <summary>
    ''' Shows the host's folder dialog with root passed on as given, defaulting to "C:". It returns
    ''' the dialog's result.
    ''' </summary>
    Friend Function SelectAFolder(Optional root As String = "C:", Optional ByVal title As String = "Select a Folder") As String
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, root)
        If root = "" Or Not My.Computer.FileSystem.DirectoryExists(root) Then
        End If
        Dim val As String = ""

        val = MwPdmApp.UserInterface.SelectDir(root, title)
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, root & "|" & val)
        Return val
    End Function
    ''' <summary>
    ''' Returns False when the source is missing or the target already exists. It saves silent mode
    ''' and KEEP_IN_WS, sets KEEP_IN_WS to "0" and silent mode to "1", turns synchronization off,
    ''' and renames through the host. It then restores both options and turns synchronization on. A
    ''' throwing rename gives False, and exceptions from the synchronization commands are ignored.
    ''' </summary>
    Friend Function RenameFile(fullFileName As String, newFullFileName As String) As Boolean
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, fullFileName & "|" & newFullFileName)
        If Not MwPdmApp.File.FileExists(fullFileName) Then Return False
        If MwPdmApp.File.FileExists(newFullFileName) Then Return False
        Dim origSilent = MwPdmApp.Options.GetOption(MwPDMApi.MWOption.MWOPT_SILENT_MODE)
        Dim origWS = MwPdmApp.Options.GetOption(MwPDMApi.MWOption.MWOPT_KEEP_IN_WS)
        Dim ShellRes As MwPDMApi.ShellResult = Nothing
        MwPdmApp.Options.SetOption(MwPDMApi.MWOption.MWOPT_KEEP_IN_WS, "0")
        MwPdmApp.Options.SetOption(MwPDMApi.MWOption.MWOPT_SILENT_MODE, "1")
        Dim cmdParams(0) As String
        cmdParams(0) = "0"
        Try
            ShellRes = MwPdmApp.CommandShell("EnableDisableDBWAclServerWindowsExplorerSynchronization", cmdParams)
        Catch ex As Exception
            ' Ignore
        End Try

        Dim ret As Boolean = False
        Try
            ret = MwPdmApp.File.FileRename(fullFileName, newFullFileName)
        Catch ex As Exception
            ret = False
        End Try
        ' Both options are put back whether or not the rename succeeded, and this happens before
        ' synchronization is turned on again.
        MwPdmApp.Options.SetOption(MwPDMApi.MWOption.MWOPT_KEEP_IN_WS, origWS)
        MwPdmApp.Options.SetOption(MwPDMApi.MWOption.MWOPT_SILENT_MODE, origSilent)
        cmdParams(0) = "1"
        Try
            ShellRes = MwPdmApp.CommandShell("EnableDisableDBWAclServerWindowsExplorerSynchronization", cmdParams)
        Catch ex As Exception
            ' Ignore
        End Try
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, fullFileName & "|" & newFullFileName & "|" & ret.ToString)
        Return ret
    End Function
    ''' <summary>
    ''' Asks the host whether the folder exists, with synchronization switched off during the check
    ''' and on again afterwards.
    ''' </summary>
    Friend Function FolderExists(folder As String) As Boolean
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, folder)
        Dim ret As Boolean = False
        DisableFileSynchronization()
        ret = MwPdmApp.File.FolderExists(folder)
        EnableFileSynchronization()
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, folder & "|" & ret.ToString)
        Return ret
    End Function
    ''' <summary>
    ''' Returns True at once when the folder already exists. Otherwise it creates the folder through
    ''' the ACL server variant when that option is "1", and through plain CreateDir when it is not.
    ''' FolderExists already toggles synchronization itself, so the toggles here are a second pair
    ''' around the create call.
    ''' </summary>
    Friend Function CreateFolder(folder As String) As Boolean
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, folder)
        Dim ret As Boolean = False
        If Not FolderExists(folder) Then
            DisableFileSynchronization()
            If MwPdmApp.Options.GetOption(MwPDMApi.MWOption.MWOPT_USE_ACL_SERVER) = "1" Then
                ret = MwPdmApp.File.CreateDirDBWServer(folder, False)
            Else
                ret = MwPdmApp.File.CreateDir(folder, False)
            End If
            EnableFileSynchronization()
        Else
            ret = True
        End If
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, folder & "|" & ret.ToString)
        Return ret
    End Function

    ''' <summary>
    ''' Returns True only when dbwapp.par exists in the global parameters folder and has the
    ''' read-only attribute. A missing file or a failure to read its info gives False.
    ''' </summary>
    Friend Function OptionsAreReadOnly() As Boolean
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
        Dim ret As Boolean = False
        Dim gpp As String = System.IO.Path.Combine(MwPdmApp.PDMSystem.GetGlobalParametersPath, "dbwapp.par")
        If System.IO.File.Exists(gpp) Then
            Dim fileInfo As System.IO.FileInfo = Nothing
            Try
                fileInfo = My.Computer.FileSystem.GetFileInfo(gpp)
            Catch ex As Exception
                fileInfo = Nothing
            End Try
            If Not IsNothing(fileInfo) Then
                If fileInfo.IsReadOnly Then
                    ret = True
                End If
                fileInfo = Nothing
            End If
        End If
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, ret.ToString)
        Return ret
    End Function

End Class
