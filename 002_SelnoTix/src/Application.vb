' Gives a host program one entry point for dialogs, per-user numbering settings and database
' lookups. Instance methods set the shared application context, usually obtain a license through
' LicManager, and then open a WPF dialog or call one of the Shared helpers. The settings live in
' Shared backing fields that start at -1 or empty: their getters call LoadSettings to read
' SelnoTix.par from the user folder, and their setters reload, assign and then rewrite the whole
' file through WriteSettings. Cached values such as the user folder, top categories and drawing
' extension come from the options API or the database on first read and are kept for the life of
' the process. The first constructor call initializes the shared code and installs the
' assembly-resolve handler, and later constructions only reload settings.
Imports System.Windows
Imports System.Windows.Controls
Imports GARVAREN
Imports GARVAREN.Common
Imports GARVAREN.Common.Diagnostics

''' <summary>
''' Almost all state is Shared, so every instance sees the same settings, caches, license manager
''' and options object; the instance members are thin entry points over that shared state.
''' </summary>
Public Class Application
    ''' <summary>
    ''' One licensing object serves every instance; it is created on the first read of LicManager
    ''' and reused for all later license checks and releases.
    ''' </summary>
    Private Shared WithEvents lManager As SoracoLicensing
    Private Shared ReadOnly Property LicManager As SoracoLicensing
        Get
            If lManager Is Nothing Then lManager = New SoracoLicensing
            Return lManager
        End Get
    End Property

#Region "GlobalOpts"
    ''' <summary>
    ''' Created on first access and then shared, so MyGlobalOpts and the instance property
    ''' MyGlobalOptions hand out the same object.
    ''' </summary>
    Private Shared WithEvents mGlobalOpts As GlobalOpts
    Public Shared ReadOnly Property MyGlobalOpts As GlobalOpts
        Get
            If mGlobalOpts Is Nothing Then mGlobalOpts = New GlobalOpts
            Return mGlobalOpts
        End Get
    End Property
    ''' <summary>
    ''' Gives callers that hold an instance the same shared options object that MyGlobalOpts
    ''' returns.
    ''' </summary>
    Public ReadOnly Property MyGlobalOptions As GlobalOpts
        Get
            Return MyGlobalOpts
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Passed to SharedCode.Initialize and SetApplication; the methods below spell it AppName, and
    ''' because Visual Basic ignores case that is this same constant.
    ''' </summary>
    Private Const appName = "SelnoTix"
    ''' <summary>
    ''' Source label used on every trace and log entry written from this class.
    ''' </summary>
    Private Const logSource As String = "SelnoTix.Application"

#Region "Format ids"
    ''' <summary>
    ''' Each Id property returns its Shared Int64 setting as text, so reading it can trigger a
    ''' settings load when the field still holds -1.
    ''' </summary>
    Public ReadOnly Property SaveAsFormatId As String
        Get
            Return SaveAsFormat.ToString
        End Get
    End Property
    Public ReadOnly Property RenameFormatId As String
        Get
            Return RenameFormat.ToString
        End Get
    End Property
    ''' <summary>
    ''' Non-numeric text is ignored and the stored value stays as it was; numeric text such as "12"
    ''' becomes 12 through the AdwFormat setter, which reloads and rewrites the settings file.
    ''' </summary>
    Public Property AdwFormatId As String
        Get
            Return AdwFormat.ToString
        End Get
        Set(value As String)
            If IsNumeric(value) Then
                AdwFormat = Convert.ToInt64(value)
            End If
        End Set
    End Property
    Public ReadOnly Property LastSaveAsFormatId As String
        Get
            Return LastSaveAsFormat.ToString
        End Get
    End Property
    Public ReadOnly Property LastRenameFormatId As String
        Get
            Return LastRenameFormat.ToString
        End Get
    End Property
    Public ReadOnly Property LastAdwFormatId As String
        Get
            Return LastAdwFormat.ToString
        End Get
    End Property
    ''' <summary>
    ''' Setting this goes through LastSavedFolder, so it reloads the settings file and rewrites it
    ''' with the new folder.
    ''' </summary>
    Public Property LastSavedDir As String
        Get
            Return LastSavedFolder
        End Get
        Set(value As String)
            LastSavedFolder = value
        End Set
    End Property
#End Region

#Region "Directories and files"
    ''' <summary>
    ''' Built once from MyUserDir and cached; null, empty or whitespace-only values cause it to be
    ''' rebuilt on the next read.
    ''' </summary>
    Private Shared Property _logOptionsFile As String
    Friend Shared ReadOnly Property LogOptionsFile As String
        Get
            If String.IsNullOrEmpty(_logOptionsFile) Or String.IsNullOrWhiteSpace(_logOptionsFile) Then
                Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
                ' The file name is the executing assembly's short name plus ".LOG", placed in the
                ' user folder; for an assembly named X the path is <user folder>\X.LOG.
                _logOptionsFile = IO.Path.Combine(MyUserDir, System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ".LOG")
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, _logOptionsFile)
            End If
            Return _logOptionsFile
        End Get
    End Property
    Private Shared Property _myUserDir As String
    Friend Shared ReadOnly Property MyUserDir As String
        Get
            ' Computed on first use and cached; it also decides where SelnoTix.par and the log
            ' options file are read and written.
            If String.IsNullOrEmpty(_myUserDir) Or String.IsNullOrWhiteSpace(_myUserDir) Then
                Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
                ' Joins the USERS_DIR option with the USER_NAME option after spaces become
                ' underscores, so a user named "cad user" gets the folder <USERS_DIR>\cad_user.
                _myUserDir = IO.Path.Combine(SharedCode.MyMwPdmApi.GetOption("USERS_DIR"), Replace(SharedCode.MyMwPdmApi.GetOption("USER_NAME"), " ", "_"))
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, _myUserDir)
            End If
            Return _myUserDir
        End Get
    End Property


#End Region

#Region "User Settings"
    ''' <summary>
    ''' The value -1 marks the field as not yet read from the file; the getter reloads while it
    ''' stays -1, and LoadSettings assigns the field directly.
    ''' </summary>
    Private Shared Property _saveAsFormat As Int64 = -1
    Public Shared Property SaveAsFormat As Int64
        Set(value As Int64)
            ' The reload comes before the assignment because WriteSettings reads every setting
            ' through its getter, and a getter that finds -1 reloads the file, which would
            ' overwrite a value assigned before that load.
            LoadSettings()
            _saveAsFormat = value
            WriteSettings()
        End Set
        Get
            ' If the file is missing or has no SAVE_AS_FORMAT line the field stays -1, so each
            ' read repeats the file load until a value is set.
            If _saveAsFormat = -1 Then
                Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
                LoadSettings()
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, _saveAsFormat)
            End If
            Return _saveAsFormat
        End Get
    End Property
    ''' <summary>
    ''' Same load-on-read and reload-assign-write pattern as SaveAsFormat, for the rename format.
    ''' </summary>
    Private Shared Property _renameFormat As Int64 = -1
    Public Shared Property RenameFormat As Int64
        Set(value As Int64)
            LoadSettings()
            _renameFormat = value
            WriteSettings()
        End Set
        Get
            If _renameFormat = -1 Then
                Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
                LoadSettings()
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, _renameFormat)
            End If
            Return _renameFormat
        End Get
    End Property
    ''' <summary>
    ''' Same pattern again, for the ADW format; AdwFormatId and ResetAdwOption also change this
    ''' field.
    ''' </summary>
    Private Shared Property _adwFormat As Int64 = -1
    Public Shared Property AdwFormat As Int64
        Set(value As Int64)
            LoadSettings()
            _adwFormat = value
            WriteSettings()
        End Set
        Get
            If _adwFormat = -1 Then
                Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
                LoadSettings()
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, _adwFormat)
            End If
            Return _adwFormat
        End Get
    End Property
    ''' <summary>
    ''' Uses the empty string as its not-loaded marker, so an empty folder makes every read reload
    ''' the file. An empty value is written as "LAST_SAVED_FOLDER ", which trims to a line with no
    ''' space, and LoadSettings then skips it.
    ''' </summary>
    Private Shared Property _lastSavedFolder As String = ""
    Public Shared Property LastSavedFolder As String
        Set(value As String)
            LoadSettings()
            _lastSavedFolder = value
            WriteSettings()
        End Set
        Get
            If _lastSavedFolder = "" Then
                Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
                LoadSettings()
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, _lastSavedFolder)
            End If
            Return _lastSavedFolder
        End Get
    End Property
    ''' <summary>
    ''' Last-used formats follow the same -1 marker and reload-assign-write pattern as the current
    ''' formats.
    ''' </summary>
    Private Shared Property _lastSaveAsFormat As Int64 = -1
    Public Shared Property LastSaveAsFormat As Int64
        Set(value As Int64)
            LoadSettings()
            _lastSaveAsFormat = value
            WriteSettings()
        End Set
        Get
            If _lastSaveAsFormat = -1 Then
                Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
                LoadSettings()
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, _lastSaveAsFormat)
            End If
            Return _lastSaveAsFormat
        End Get
    End Property
    Private Shared Property _lastRenameFormat As Int64 = -1
    Public Shared Property LastRenameFormat As Int64
        Set(value As Int64)
            LoadSettings()
            _lastRenameFormat = value
            WriteSettings()
        End Set
        Get
            If _lastRenameFormat = -1 Then
                Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
                LoadSettings()
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, _lastRenameFormat)
            End If
            Return _lastRenameFormat
        End Get
    End Property
    ''' <summary>
    ''' The last of the seven persisted settings; WriteSettings writes all seven together in a fixed
    ''' order.
    ''' </summary>
    Private Shared Property _lastAdwFormat As Int64 = -1
    Public Shared Property LastAdwFormat As Int64
        Set(value As Int64)
            LoadSettings()
            _lastAdwFormat = value
            WriteSettings()
        End Set
        Get
            If _lastAdwFormat = -1 Then
                Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
                LoadSettings()
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, _lastAdwFormat)
            End If
            Return _lastAdwFormat
        End Get
    End Property

#End Region

#Region "DaldeRio Pdm Shared Settings"
    ''' <summary>
    ''' Nothing means the value has not been fetched yet; an empty string is a cached result.
    ''' </summary>
    Private Shared Property _myUserName As String
    Public Shared ReadOnly Property MyUserName As String
        Get
            If IsNothing(_myUserName) Then
                Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
                ' Set to empty before the call so that a failing GetOption leaves an empty name
                ' cached and logged, not retried on every read.
                _myUserName = ""
                Try
                    _myUserName = SharedCode.MyMwPdmApi.GetOption("USER_NAME")
                Catch ex As Exception
                    Log.WriteError("Unable to get USER_NAME option", ex, logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
                End Try
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, _myUserName)
            End If
            Return _myUserName
        End Get
    End Property

    Private Shared Property _myDbwarmGroup As String
    Public Shared ReadOnly Property MyDBWarmGroup As String
        Get
            ' Cached only when the API returns something other than Nothing; a Nothing result is
            ' fetched again on the next read.
            If IsNothing(_myDbwarmGroup) Then
                Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
                _myDbwarmGroup = SharedCode.MyMwPdmApi.MyDbwarmGroup
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, _myDbwarmGroup)
            End If
            Return _myDbwarmGroup
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Shared list of category objects that ClearCategoryLoadedInTreeValue walks to reset their
    ''' tree state.
    ''' </summary>
    Friend Shared Property AllCategories As New List(Of Category)

    Private Shared Property _topCategories As Collection
    ''' <summary>
    ''' Built once on first read and then returned as the same Collection; a failure inside a row is
    ''' logged and that row is left out, and later rows still load.
    ''' </summary>
    Public Shared ReadOnly Property TopCategories As Collection
        Get
            If IsNothing(_topCategories) Then
                Log.TraceStart(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
                _topCategories = New Collection
                ' Picks the direct children of the ROOT row, leaves out ROOT itself, treats NULL
                ' isClass or isSubTree as not flagged, excludes rows flagged 'Y', and sorts by
                ' name.
                Dim strSQL = "SELECT DISTINCT(ID), NAME, SUBTREE FROM TblCategories WHERE PARENT IN (SELECT ID FROM TblCategories WHERE NAME = 'ROOT') AND NAME <> 'ROOT' AND (isClass IS NULL OR isClass <> 'Y') AND (isSubTree IS NULL OR isSubTree <> 'Y') ORDER BY NAME"
                Dim dt = SharedCode.DBConnection.GetDataTable(strSQL, SharedCode.MyMwPdmApi.DbwCustConnStr)
                Log.WriteDebug("Top categories count: " & dt.Rows.Count, logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
                If dt.Rows.Count > 0 Then
                    For Each r As DataRow In dt.Rows
                        Dim id = r(0).ToString
                        Dim name = r(1).ToString
                        Dim subtree = r(2).ToString
                        Log.WriteDebug("Creating category: " & id & " - " & name, logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
                        Try
                            ' Convert.ToInt32 throws for a non-integer ID, and the Catch below
                            ' then skips that category and logs it.
                            Dim newTc = New Category(Convert.ToInt32(id) _
                           , name _
                           , subtree)
                            Log.WriteDebug("Adding to top category collection: " & id & " - " & name, logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
                            _topCategories.Add(newTc)
                        Catch ex As Exception
                            Log.WriteError("TopCategories.Create(" & id & ", " & name & ")", ex, logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
                        End Try

                    Next
                End If
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
            End If
            Return _topCategories
        End Get

    End Property
    Private Shared Property _idOfLastPart As String = ""
    Public Shared ReadOnly Property IdOfLastPart As String
        Get
            ' Tries the newest part, then the newest assembly, then the newest generic document,
            ' all ordered by creation date, and keeps the first non-empty id. The result is cached
            ' once it is non-empty.
            If _idOfLastPart = "" Then
                Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
                ' Assigned before the queries, so if all three come back empty this value is what
                ' gets returned and cached.
                _idOfLastPart = "12345"
                ''get last part
                Dim strsql = "SELECT TOP 1 " & SharedCode.Localizer.IdField & " FROM " & SharedCode.Localizer.DocTable & " WHERE " & SharedCode.Localizer.TField & " = 'P' ORDER BY " & SharedCode.Localizer.CreationDateField & " DESC"
                Dim s = SharedCode.DBConnection.GetValue(strsql)
                If Not s = "" Then
                    _idOfLastPart = s
                Else
                    ''get last assy
                    strsql = "SELECT TOP 1 " & SharedCode.Localizer.IdField & " FROM " & SharedCode.Localizer.DocTable & " WHERE " & SharedCode.Localizer.TField & " = 'A' ORDER BY " & SharedCode.Localizer.CreationDateField & " DESC"
                    s = SharedCode.DBConnection.GetValue(strsql)
                    If Not s = "" Then
                        _idOfLastPart = s
                    Else
                        'get last gendoc
                        strsql = "SELECT TOP 1 " & SharedCode.Localizer.IdField & " FROM " & SharedCode.Localizer.DocTable & " WHERE " & SharedCode.Localizer.TField & " = 'G' ORDER BY " & SharedCode.Localizer.CreationDateField & " DESC"
                        s = SharedCode.DBConnection.GetValue(strsql)
                        If Not s = "" Then
                            _idOfLastPart = s
                        End If
                    End If
                End If
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, _idOfLastPart)
            End If
            Return _idOfLastPart

        End Get
    End Property

    Private Shared Property _drawingExt As String = ""
    Public Shared ReadOnly Property DrawingExt As String
        Get
            ' Resolved once. The database is asked first, then the application-name environment
            ' variable, and ".DWG" is the final default.
            If _drawingExt = "" Then
                Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
                Dim fileNameField = SharedCode.Localizer.FileNameField
                ' For drawing rows whose file name contains a dot, it takes the text from the last
                ' dot onward and groups by it, ordered by count so the most common extension comes
                ' first. For "a.b.dwg", REVERSE gives "gwd.b.a", CHARINDEX finds the dot at 4, and
                ' RIGHT(name, 4) yields ".dwg".
                Dim strSQL = "SELECT RIGHT(" & fileNameField & ", CHARINDEX('.', REVERSE(" & fileNameField & "), 1)), COUNT(RIGHT(" & fileNameField & ", CHARINDEX('.', REVERSE(" & fileNameField & "), 1))) FROM " & SharedCode.Localizer.DocTable & " WHERE " & SharedCode.Localizer.TField & " = 'D' AND " & fileNameField & " IS NOT NULL AND CHARINDEX('.', REVERSE(" & fileNameField & "), 1) > 0 GROUP BY RIGHT(" & fileNameField & ", CHARINDEX('.', REVERSE(" & fileNameField & "), 1)) ORDER BY COUNT(RIGHT(" & fileNameField & ", CHARINDEX('.', REVERSE(" & fileNameField & "), 1))) DESC"
                Dim s = SharedCode.DBConnection.GetValue(strSQL)
                If Not s = "" Then
                    ' The database value is uppercased, so ".dwg" is cached as ".DWG".
                    _drawingExt = s.ToUpper
                Else
                    ' Used only when no drawing rows exist. Each of the three recognised
                    ' application names maps to a drawing extension, and any other name leaves the
                    ' value empty.
                    Dim appNameUpper As String = SharedCode.MyMwPdmApi.GetEnvironmentVariable("DBWorksApplicationName").ToUpper
                    Select Case appNameUpper
                        Case "DBWorks".ToUpper
                            _drawingExt = ".SLDDRW"
                        Case "DBInventor".ToUpper
                            _drawingExt = ".IDW"
                        Case "DBSolidEdge".ToUpper
                            _drawingExt = ".DFT"
                    End Select
                End If
                ' Any case that is still empty, including an unrecognised application name, falls
                ' back to ".DWG".
                If _drawingExt = "" Then _drawingExt = ".DWG"

                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, _drawingExt)
            End If
            Return _drawingExt

        End Get

    End Property

    Private Shared Property _sampleFileExt As String = ""
    ''' <summary>
    ''' Filled from GetSampleFileExt on the first read while empty. SelectAFormat overwrites it on
    ''' every call with either the caller's extension or the application default.
    ''' </summary>
    Public Shared Property SampleFileExt As String
        Get
            If _sampleFileExt = "" Then
                Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
                _sampleFileExt = GetSampleFileExt()
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
            End If
            Return _sampleFileExt

        End Get
        Set(value As String)
            _sampleFileExt = value
        End Set
    End Property

    ''' <summary>
    ''' Shared flag, so the one-time setup runs only for the first instance created in the process.
    ''' </summary>
    Private Shared Property eventsHandled As Boolean = False
    Public Sub New()
        ' Initialize runs before the resolver is hooked. Any later instance skips both steps and
        ' only reloads the settings.
        If Not eventsHandled Then
            eventsHandled = True
            ''set up logging and services with shared code
            SharedCode.Initialize(appName)
            ''set up assembly resolution
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf MyResolveEventHandler
        End If
        ' Runs on every construction, so each new instance starts from the current contents of the
        ' settings file.
        LoadSettings()
    End Sub

    ''' <summary>
    ''' Sets the shared application context and does nothing else.
    ''' </summary>
    Public Sub Test()
        SharedCode.SetApplication(appName)
    End Sub
#Region "Dialogs"
    ''' <summary>
    ''' The return value is whatever the license manager reports for acquiring the license; no
    ''' dialog is shown.
    ''' </summary>
    Public Function IntegrityCheck() As Boolean
        SharedCode.SetApplication(AppName)
        ''public function should check out the integrity of the installation - it should pass the name of the calling application
        Return LicManager.GetTheLicense()
    End Function

    Public Sub ReleaseLicense()
        SharedCode.SetApplication(AppName)
        ''public sub should release the licence for other applications to access
        LicManager.ReleaseLicense()
    End Sub
    ''' <summary>
    ''' The dialog opens only when the license is obtained; otherwise the method returns without any
    ''' message.
    ''' </summary>
    Public Sub ShowResetWindowsDialog()
        SharedCode.SetApplication(AppName)
        If LicManager.GetTheLicense Then
            Dim myDlg As New ResetWindowPositions
            myDlg.ShowDialog()
        End If
    End Sub
    ''' <summary>
    ''' No license check here. The caller gets the dialog's ReturnValue once the modal window
    ''' closes.
    ''' </summary>
    Public Function ShowDwgReplacementDialog(ByVal modelUid As Int64, ByVal dwgUid As Int64) As Integer
        SharedCode.SetApplication(AppName)
        Dim myDlg As New ReplaceDwgDialog(modelUid, dwgUid)
        myDlg.ShowDialog()
        Return myDlg.ReturnValue
    End Function
    ''' <summary>
    ''' The document type letter is read from the database and uppercased. A, P, D and G each build
    ''' the matching document object, and any other letter leaves theDoc as Nothing, so no checkout
    ''' runs and no message appears.
    ''' </summary>
    Public Sub CheckThisOut(ByVal docUid As Int64)
        SharedCode.SetApplication(AppName)
        Dim theDoc As IDocument = Nothing
        Select Case SharedCode.DBConnection.GetDocumentValue(docUid, SharedCode.Localizer.TField).ToUpper
            Case "A"
                theDoc = New AssemblyDoc(docUid)
            Case "P"
                theDoc = New PartDoc(docUid)
            Case "D"
                theDoc = New DrawingDoc(docUid)
            Case "G"
                theDoc = New GenericDoc(docUid)
        End Select
        If Not IsNothing(theDoc) Then
            Dim ok = UtilityMethods.CheckThisOut(theDoc)
            ' Shows the Boolean checkout result to the user as text, for example "Check Out OK:
            ' True".
            MessageBox.Show("Check Out OK: " & ok.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Uses index-based access over the shared list; an empty list runs no iterations.
    ''' </summary>
    Friend Shared Sub ClearCategoryLoadedInTreeValue()
        For i As Int64 = 0 To AllCategories.Count - 1
            AllCategories(i).ClearUIProperties()
        Next
    End Sub
    ''' <summary>
    ''' Builds the tree depth-first. Each child row becomes a TreeViewItem with a CheckBox header
    ''' showing the name and a Tag holding the ID as a string, and its own children are loaded
    ''' before it is added to the parent.
    ''' </summary>
    Private Shared Sub LoadChildCategories(ParentCatId As String, ParentCatObj As TreeViewItem)
        Log.TraceStart(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, ParentCatId)
        ' Rows whose ID equals the parent ID are excluded, so a category listed as its own parent
        ' does not recurse into itself. Any non-null ISCLASS value excludes a row, whereas
        ' TopCategories keeps values other than 'Y'.
        Dim strSQL = "SELECT DISTINCT(ID), NAME, SUBTREE FROM TblCategories where parent = " & ParentCatId & " and ID <> " & ParentCatId & " AND ISCLASS IS NULL ORDER BY NAME"
        Dim dt = SharedCode.DBConnection.GetDataTable(strSQL, SharedCode.MyMwPdmApi.DbwCustConnStr)
        If dt.Rows.Count > 0 Then
            For Each r As DataRow In dt.Rows
                Dim id = r(0).ToString
                Dim name = r(1).ToString
                Dim subtree = r(2).ToString
                Dim cbx As New CheckBox
                cbx.Content = name
                cbx.VerticalContentAlignment = VerticalAlignment.Center
                Dim newTvi As New TreeViewItem
                newTvi.Header = cbx
                newTvi.Tag = id
                LoadChildCategories(id, newTvi)
                ParentCatObj.Items.Add(newTvi)
            Next
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, ParentCatId)
    End Sub
    Public Shared Sub ShowLogOptions()
        SharedCode.SetApplication(appName)
        Log.TraceStart(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' Topmost keeps the log options window above the host application's windows while it is
        ' open.
        Dim myDlg As New LoggerOptions With {.Topmost = True}
        myDlg.ShowDialog()
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
    Public Shared Sub ShowAbout()
        SharedCode.SetApplication(appName)
        Log.TraceStart(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim myDlg As New AboutSelnoTix
        Log.WriteDebug("About to set topmost", logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString)
        myDlg.Topmost = True
        Log.WriteDebug("About to show the about dialog", logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString)
        myDlg.ShowDialog()
        Log.TraceEnd(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
    ''' <summary>
    ''' Opens the format options without a license check; ShowOptions is the instance entry point
    ''' that checks the license first.
    ''' </summary>
    Public Shared Sub ShowFormatOptions()
        SharedCode.SetApplication(appName)
        Log.TraceStart(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim myDlg As New AutoNumberOptions
        myDlg.ShowDialog()
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
    ''' <summary>
    ''' License-gated wrapper over ShowFormatOptions; without a license the method only writes its
    ''' trace entries.
    ''' </summary>
    Public Sub ShowOptions()
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        If LicManager.GetTheLicense() Then
            ShowFormatOptions()
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
    ''' <summary>
    ''' The admin dialog opens only when the license is obtained.
    ''' </summary>
    Public Sub ShowReturnReservedNumbersAdminTool()
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        If LicManager.GetTheLicense() Then
            Dim myDlg As New ReservedNumbersAdminTool
            myDlg.ShowDialog()
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
    Public Sub ShowOptionsOld()
        SharedCode.SetApplication(AppName)
        ' Opens the Options window with no license check and no tracing.
        Dim myDlg As New Options
        myDlg.ShowDialog()
    End Sub
    ''' <summary>
    ''' License-gated entry that shows the format list in view-only mode through ListFormats.
    ''' </summary>
    Public Sub ShowList()
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        If LicManager.GetTheLicense Then
            ListFormats()
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
    Public Shared Function ShowFormatList(Optional iType As Integer = 0, Optional FileExt As String = "", Optional ExistingUid As Int64 = 0) As Int64
        ' iType selects the save mode: 1 is SaveAs, 2 is Rename and 3 is Adw, while 0 (the
        ' default) or any other value opens the list just for viewing.
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim myDlg As New AutoNumberFormatList
        Select Case iType
            Case 1
                myDlg.vModel.MySaveType = SaveType.SaveAs
            Case 2
                myDlg.vModel.MySaveType = SaveType.Rename
            Case 3
                myDlg.vModel.MySaveType = SaveType.Adw
            Case Else
                myDlg.vModel.MySaveType = SaveType.JustShow
        End Select
        ' The extension and existing uid reach the dialog's view model before it is shown, so the
        ' list can use them as it opens.
        myDlg.vModel.FileExt = FileExt
        myDlg.vModel.ExistingUid = ExistingUid
        myDlg.Topmost = True
        myDlg.ShowDialog()
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' Read after the modal window closes, so this is the uid the user picked in the dialog.
        Return myDlg.SelectedFormatUid
    End Function
    ''' <summary>
    ''' License-gated wrapper over the shared ShowAbout.
    ''' </summary>
    Public Sub ShowAboutDialog()
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        If LicManager.GetTheLicense Then
            ShowAbout()
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
    ''' <summary>
    ''' License-gated wrapper over the shared ShowLogOptions.
    ''' </summary>
    Public Sub ShowLogOpts()
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        If LicManager.GetTheLicense() Then
            ShowLogOptions()
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
    ''' <summary>
    ''' Shows a modal error window for the configuration name given; no license check.
    ''' </summary>
    Public Shared Sub ShowConfigErrDialog(ByVal cName As String)
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, cName)
        Dim myDlg As New ConfigError(cName)
        myDlg.ShowDialog()
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, cName)
    End Sub
    ''' <summary>
    ''' Instance entry that delegates to the shared ShowConfigErrDialog.
    ''' </summary>
    Public Sub ShowConfigErrorDialog(ByVal cName As String)
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, cName)
        ShowConfigErrDialog(cName)
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, cName)
    End Sub
    ''' <summary>
    ''' Calls ShowFormatList with its defaults, so the list opens in view-only mode and the selected
    ''' uid is discarded.
    ''' </summary>
    Public Shared Sub ListFormats()
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ShowFormatList()
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
#End Region


#Region "Interface methods"

    ''' <summary>
    ''' Overwrites SelnoTix.par with ASCII text, one "KEY value" line per setting. If the file
    ''' cannot be opened, the error is logged and nothing is written.
    ''' </summary>
    Public Shared Sub WriteSettings()
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' Uses the same path that LoadSettings reads, so what is written here is what the next
        ' load sees.
        Dim fName As String = IO.Path.Combine(MyUserDir, "SelnoTix.par")
        Dim sw As IO.StreamWriter
        Try
            sw = My.Computer.FileSystem.OpenTextFileWriter(fName, False, System.Text.Encoding.ASCII)
        Catch ex As Exception
            Log.WriteError("Unable to write settings - unable to write to file: " & fName, ex, logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
            Exit Sub
        End Try
        ' Each value comes through its public getter, so a field still at -1 or empty makes that
        ' getter reload the file first. A current save-as format of 42 is written as the line
        ' "SAVE_AS_FORMAT 42".
        sw.WriteLine("SAVE_AS_FORMAT " & SaveAsFormat)
        sw.WriteLine("RENAME_FORMAT " & RenameFormat)
        sw.WriteLine("ADW_FORMAT " & AdwFormat)
        sw.WriteLine("LAST_SAVE_AS_FORMAT " & LastSaveAsFormat)
        sw.WriteLine("LAST_RENAME_FORMAT " & LastRenameFormat)
        sw.WriteLine("LAST_ADW_FORMAT " & LastAdwFormat)
        ' The folder is written as-is after one space; spaces inside it survive because
        ' LoadSettings splits only on the first space.
        sw.WriteLine("LAST_SAVED_FOLDER " & LastSavedFolder)
        sw.Close()
        sw = Nothing
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    ''' <summary>
    ''' Reads SelnoTix.par from the user folder. Tabs become spaces and each line is trimmed;
    ''' blank lines and lines starting with ';' are skipped. The key is matched without regard to
    ''' case, unknown keys are ignored, and a numeric value that fails to parse leaves the field
    ''' unchanged. A missing file is logged and nothing changes.
    ''' </summary>
    Public Shared Sub LoadSettings()
        ' Assigns the backing fields directly and never the public setters, so loading does not
        ' trigger WriteSettings and cannot recurse into another load.
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim fName As String = IO.Path.Combine(MyUserDir, "SelnoTix.par")
        If My.Computer.FileSystem.FileExists(fName) Then
            Dim sr As IO.StreamReader
            Try
                sr = My.Computer.FileSystem.OpenTextFileReader(fName, System.Text.Encoding.ASCII)
            Catch ex As Exception
                Log.WriteError("Unable to load settings - unable to read file: " & fName, ex, logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
                Exit Sub
            End Try
            While Not sr.EndOfStream
                Dim line As String = sr.ReadLine()
                If line.Length > 0 Then
                    ' Tabs become spaces before the split. "RENAME_FORMAT<tab> 7" becomes
                    ' "RENAME_FORMAT  7", the first space is at position 14, the key is
                    ' "RENAME_FORMAT", and the value " 7" trims to "7".
                    line = Replace(line, Chr(9), " ")
                    line = line.Trim()
                    If line.Length > 0 Then
                        If Not line.Substring(0, 1) = ";" Then
                            ' InStr is 1-based, so spc - 1 characters form the key and
                            ' Substring(spc) starts right after the separating space.
                            Dim spc As Int32 = InStr(line, " ")
                            ' A line with no space, such as a key with an empty value, has no
                            ' value part and is skipped.
                            If spc > 0 Then
                                Dim tKey As String, tVal As String
                                tKey = line.Substring(0, spc - 1)
                                tVal = line.Substring(spc)
                                tKey = tKey.Trim()
                                tVal = tVal.Trim()
                                Select Case tKey.ToUpper
                                    Case "SAVE_AS_FORMAT"
                                        If IsNumeric(tVal) Then
                                            Try
                                                _saveAsFormat = Convert.ToInt64(tVal)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    Case "RENAME_FORMAT"
                                        If IsNumeric(tVal) Then
                                            Try
                                                _renameFormat = Convert.ToInt64(tVal)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    Case "ADW_FORMAT"
                                        If IsNumeric(tVal) Then
                                            Try
                                                _adwFormat = Convert.ToInt64(tVal)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    Case "LAST_SAVE_AS_FORMAT"
                                        If IsNumeric(tVal) Then
                                            Try
                                                _lastSaveAsFormat = Convert.ToInt64(tVal)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    Case "LAST_RENAME_FORMAT"
                                        If IsNumeric(tVal) Then
                                            Try
                                                _lastRenameFormat = Convert.ToInt64(tVal)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    Case "LAST_ADW_FORMAT"
                                        If IsNumeric(tVal) Then
                                            Try
                                                _lastAdwFormat = Convert.ToInt64(tVal)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    Case "LAST_SAVED_FOLDER"
                                        ' Everything after the first space is kept, so a value
                                        ' like "C:\My Parts" is read back whole.
                                        _lastSavedFolder = tVal
                                End Select
                            End If
                        End If
                    End If
                End If
            End While
            sr.Close()
            sr = Nothing
        Else
            Log.WriteError("Unable to load settings - unable to find file: " & fName, logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
    ''' <summary>
    ''' Returns True only when three options are "1" and a non-comment line of BomTitle.txt in
    ''' SCHEMA_DIR contains the alternate-name configuration property token. Otherwise it returns
    ''' False, except that an unreadable file returns True.
    ''' </summary>
    Public Shared Function RenameOnlyConfigAllowed() As Boolean
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")

        Dim ans As Boolean = False
        ''if dalderio is installed, check that system option is set
        Dim itemSyncOption As String = "1"
        Dim buildDate = SharedCode.MyMwPdmApi.BuildDate
        Log.WriteDebug("Dalderio Build Date: " & buildDate)
        ' BuildDate is compared as a number; only builds above this value read the sync option
        ' from the system options.
        If buildDate > 20170502 Then
            ''7th August 2017 - v2.5 needs to read this setting only for appropriate builds
            itemSyncOption = SharedCode.MyMwPdmApi.GetOption("KEEP_CAD_CONFIGURATION_PROPERTIES_SYNCHRONIZED")
        End If

        Dim bomTitleSetting = SharedCode.MyMwPdmApi.GetOption("WRITE_ONLY_PROPERTIES_DEFINED_IN_BOMTITLE_TXT")
        Dim updateAfterRename = SharedCode.MyMwPdmApi.GetOption("UPDATE_ID_AFTER_RENAME")
        ' All three options must be exactly "1"; any other value, including an empty string, gives
        ' False without opening the file.
        If itemSyncOption = "1" And bomTitleSetting = "1" And updateAfterRename = "1" Then
            Dim schemaDir As String = SharedCode.MyMwPdmApi.GetOption("SCHEMA_DIR")
            If schemaDir.Length > 0 Then
                ' A missing trailing backslash is added before the file name; "S:\schema" becomes
                ' "S:\schema\BomTitle.txt".
                If Not Right(schemaDir, 1) = "\" Then schemaDir += "\"
                Dim bomTitleFile As String = schemaDir & "BomTitle.txt"
                ''if the file exists, create the config data structure
                If My.Computer.FileSystem.FileExists(bomTitleFile) Then
                    Dim sr As IO.StreamReader
                    Try
                        sr = My.Computer.FileSystem.OpenTextFileReader(bomTitleFile, System.Text.Encoding.ASCII)
                    Catch ex As Exception
                        Log.WriteError("Unable to read BomTitle.txt: " & bomTitleFile, ex, logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
                        ' An open failure returns True at once; reading the file never starts and
                        ' the closing trace entry is not written.
                        Return True
                    End Try


                    While Not sr.EndOfStream
                        Dim line As String = sr.ReadLine()
                        If line.Length > 0 Then
                            line = Replace(line, Chr(9), " ")
                            line = line.Trim()
                            If line.Length > 0 Then
                                If Not line.Substring(0, 1) = ";" Then
                                    ' Both sides are uppercased, so the token matches anywhere in
                                    ' the line regardless of case; the first match ends the scan.
                                    If InStr(line.ToUpper, "SolidWorks@ConfigurationProperty@AlternateName".ToUpper) > 0 Then
                                        ans = True
                                        Exit While
                                    End If
                                End If
                            End If
                        End If
                    End While
                    sr.Close()
                End If
            End If
        End If


        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, ans.ToString)
        Return ans
    End Function
    ''' <summary>
    ''' Returns 0 for an empty extension without showing a dialog. Otherwise the dialog receives the
    ''' uppercased extension with one leading dot, and its DrwUid is returned.
    ''' </summary>
    Public Function SelectOtherCadDrawing(ByVal docExt As String, Optional ByVal DocUid As Int64 = 0) As Integer
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, docExt & "|" & DocUid.ToString)
        If docExt.Length = 0 Then Return 0
        Dim fileExt As String = docExt.ToUpper
        ' Both "dwg" and ".dwg" end up as ".DWG" for the dialog.
        If Not docExt.Substring(0, 1) = "." Then
            fileExt = "." & docExt.ToUpper
        End If
        Dim ans As Integer = 0
        Dim fm As New PromptForUpgradeDrawing(fileExt, DocUid)
        fm.ShowDialog()

        ans = fm.DrwUid
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, docExt & "|" & DocUid.ToString & "|" & ans)
        Return ans
    End Function

    ''' <summary>
    ''' Returns the last extension uppercased with a leading dot, or "" when there is no dot or the
    ''' dot is the last character.
    ''' </summary>
    Public Shared Function GetExtFromFileName(ByVal fileName As String) As String
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, fileName)
        Dim ans = ""
        If fileName.Length > 0 Then
            Dim lastDot = InStrRev(fileName, ".")
            ' InStrRev gives a 1-based position, and the same number used with 0-based Substring
            ' starts just after the dot. For "a.b.txt", lastDot is 4 and Substring(4) is "txt",
            ' giving ".TXT".
            If lastDot > 0 And lastDot < fileName.Length Then
                ans = "." & fileName.Substring(lastDot).ToUpper
            End If
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, fileName & "|" & ans)
        Return ans
    End Function

    ''' <summary>
    ''' Returns True only when the license was obtained and the reset ran; False means nothing
    ''' changed.
    ''' </summary>
    Public Function ResetMyOptions() As Boolean
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim ans As Boolean = False
        If LicManager.GetTheLicense() Then
            ans = True
            ResetOptions()
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Return ans
    End Function

    ''' <summary>
    ''' Sets the three current formats to 0, not -1, so their getters treat them as loaded. The
    ''' last-used formats and the saved folder are left as they are, and WriteSettings then persists
    ''' everything.
    ''' </summary>
    Public Shared Sub ResetOptions()
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        _saveAsFormat = 0
        _renameFormat = 0
        _adwFormat = 0
        WriteSettings()
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")

    End Sub
    ''' <summary>
    ''' Clears only the ADW format to 0 and rewrites the settings file.
    ''' </summary>
    Public Shared Sub ResetAdwOption()
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        _adwFormat = 0
        WriteSettings()
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
    ''' <summary>
    ''' Reloads settings, sets SampleFileExt, and opens the format list in the mode named by
    ''' CheckBoxContext. The context argument only goes into the trace.
    ''' </summary>
    Public Function SelectAFormat(Optional ByVal context As String = "", Optional ByVal CheckBoxContext As String = "", Optional ByVal theFileExt As String = "", Optional ByVal ExistingUid As Int64 = 0) As Int64
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, context & "|" & CheckBoxContext & "|" & theFileExt)
        LoadSettings()
        ' An empty extension argument means the application default is used, for example ".DOCX"
        ' when the application name is not recognised.
        If theFileExt = "" Then
            SampleFileExt = GetSampleFileExt()
        Else
            SampleFileExt = theFileExt
        End If

        Dim iType As Integer = 0
        ' The match ignores case: "rename" becomes iType 2 (Rename mode), and any unrecognised
        ' text becomes 0, a view-only list.
        Dim subject = CheckBoxContext.ToUpper
        Select Case subject
            Case "SAVE_AS"
                iType = 1
            Case "RENAME"
                iType = 2
            Case "ADW"
                iType = 3
        End Select
        ' The chosen format uid comes back from the dialog; the value when nothing is chosen
        ' depends on the dialog.
        Dim ans As Int64 = ShowFormatList(iType, SampleFileExt, ExistingUid)
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, context & "|" & CheckBoxContext & "|" & theFileExt & "|" & ans.ToString())
        Return ans
    End Function
    ''' <summary>
    ''' With SetProperties False the Format is only constructed from its id and its properties are
    ''' not loaded.
    ''' </summary>
    Public Function GetFormat(ByVal FormatId As Int32, Optional ByVal SetProperties As Boolean = True) As Format
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, FormatId.ToString & "|" & SetProperties.ToString)
        Dim ans As Format = New Format(FormatId)
        If SetProperties Then
            ans.SetProperties()
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, FormatId.ToString & "|" & SetProperties.ToString & "|" & ans.Id.ToString)
        Return ans
    End Function
    ''not interface -- returns a value to say which button is clicked
    Public Function ShowConfirmationDialog(ByVal Title As String, ByVal Message As String, Optional ByVal OkButtonMessage As String = "", Optional ByVal CancelButtonMessage As String = "") As Short
        ' Returns the ConfirmationBox's ReturnSelection after the modal window closes; empty
        ' button texts are passed through to the box.
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, Title & "|" & Message & "|" & OkButtonMessage & "|" & CancelButtonMessage)

        Dim cMsg As New ConfirmationBox(Title, Message, OkButtonMessage, CancelButtonMessage)
        cMsg.ShowDialog()
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, Title & "|" & Message & "|" & OkButtonMessage & "|" & CancelButtonMessage)
        Return cMsg.ReturnSelection
    End Function
    ''interface method - create a temporary form to allow other assemblies to trigger the #/desc change form
    Public Function GetNewChangeForm()
        ' Returns the ChangeNumber window without showing it. The function declares no return
        ' type, so callers receive it as Object.
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim newChgFrm As New ChangeNumber
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Return newChgFrm
    End Function
    ''' <summary>
    ''' UpdateAllConfigsIds is an output: it is overwritten with the dialog's choice after the
    ''' window closes, and OptionSetting is returned.
    ''' </summary>
    Public Function ShowRenameOptions(ByRef UpdateAllConfigsIds As Boolean) As Integer
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, UpdateAllConfigsIds.ToString)
        Dim newOpts As New RenameOptions
        newOpts.Topmost = True
        newOpts.ShowDialog()
        UpdateAllConfigsIds = newOpts.UpdateAllConfigIds
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, UpdateAllConfigsIds.ToString & "|" & newOpts.OptionSetting.ToString)
        Return newOpts.OptionSetting

    End Function
    ''' <summary>
    ''' Shows the change form seeded with the incoming number and description. Only when the user
    ''' does not cancel are both ByRef arguments overwritten and True returned.
    ''' </summary>
    Public Function ShowNumberChange(ByVal formatId As Integer, ByRef numberToUse As String, ByRef descToUse As String) As Boolean
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, formatId.ToString & "|" & numberToUse & "|" & descToUse)
        Dim fmt As New Format(formatId)
        fmt.SetProperties
        Dim chgFrm As New ChangeNumber
        ' A NumberChangeAllowed value of 1 locks the id field and 2 locks the description field;
        ' any other value leaves both editable.
        Select Case fmt.NumberChangeAllowed
            Case 1
                chgFrm.MyIdEnabled = False
            Case 2
                chgFrm.MyDescriptionEnabled = False
        End Select
        chgFrm.MyTitle = "Format: " & fmt.Description

        chgFrm.MyId = numberToUse
        chgFrm.MyDescription = descToUse
        chgFrm.Topmost = True
        chgFrm.ShowDialog()
        Dim ans As Boolean = False
        If Not chgFrm.UserCanceled Then
            numberToUse = chgFrm.MyId
            descToUse = chgFrm.MyDescription
            ans = True
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, formatId.ToString & "|" & numberToUse & "|" & descToUse & "|" & ans.ToString)
        Return ans
    End Function

    ''' <summary>
    ''' Returns the number of documents registered in that folder, or -1 when the query returns
    ''' nothing or the text is not an Int32.
    ''' </summary>
    Public Shared Function GetRegisteredFileCount(ByVal folder As String) As Integer
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, folder)
        Dim ans As Integer = -1
        ' Single quotes are doubled for the SQL literal; a folder "C:\it's" is sent as 'C:\it''s'.
        ' The comparison is an exact match on the stored directory text.
        Dim strSQL As String = "SELECT COUNT(*) FROM " & SharedCode.Localizer.DocTable & " WHERE " & SharedCode.Localizer.FileDirectoryField & " = '" & Replace(folder, "'", "''") & "'"
        Dim s = SharedCode.DBConnection.GetValue(strSQL)
        If Not s = "" Then
            Try
                ans = Convert.ToInt32(s)
            Catch ex As Exception
                Log.WriteError("Unable to convert to Int32: " & s, ex, logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
            End Try
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, folder & "|" & ans)
        Return ans
    End Function

    ''' <summary>
    ''' Removes the item from whichever TreeView or TreeViewItem holds it; an item with no parent or
    ''' another parent type is left in place.
    ''' </summary>
    Public Shared Sub RemoveTreeItemFromParent(ByVal tItem As TreeViewItem)
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        If Not IsNothing(tItem.Parent) Then
            ' Select Case compares exact Type objects, so a parent whose class derives from
            ' TreeView or TreeViewItem matches neither case.
            Select Case tItem.Parent.GetType
                Case GetType(TreeView)
                    CType(tItem.Parent, TreeView).Items.Remove(tItem)
                Case GetType(TreeViewItem)
                    CType(tItem.Parent, TreeViewItem).Items.Remove(tItem)
            End Select
        End If
        Log.TraceEnd(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
    ''don't need to expose this method
    Private Shared Function GetSampleFileExt() As String
        ' Maps the three recognised application names to their part-file extensions, and any other
        ' value to ".DOCX".
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim ans As String = ""
        Dim appNameUpper As String = SharedCode.MyMwPdmApi.GetEnvironmentVariable("DBWorksApplicationName").ToString.ToUpper
        Select Case appNameUpper
            Case "DBWorks".ToUpper
                ans = ".SLDPRT"
            Case "DBInventor".ToUpper
                ans = ".IPT"
            Case "DBSolidEdge".ToUpper
                ans = ".PRT"
            Case Else
                ans = ".DOCX"
        End Select
        If ans = "" Then
            ans = ".DOCX"
        End If
        If Not ans.Substring(0, 1) = "." Then
            ans = "." & ans
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, ans)
        Return ans
    End Function

    ''' <summary>
    ''' Lists installed products named SelnoTix through the WMI Win32_Product class, with name
    ''' and version; any error is logged and not rethrown.
    ''' </summary>
    Public Shared Sub WriteInstalledSoftwareToLog()
        ' Each matching product is logged with a running number starting at 1 followed by a
        ' tab-indented version.
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Try
            Dim MySrch As New System.Management.ManagementObjectSearcher("Select * from Win32_Product Where Name = 'SelnoTix'")
            Dim MyQuery = MySrch.Get()
            Dim myOs As System.Management.ManagementObject
            Dim rowIndex As Integer = 1
            For Each myOs In MyQuery
                Log.WriteInfo(rowIndex & ": " & myOs("Name").ToString & vbCrLf & vbTab & myOs("Version").ToString, logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
                rowIndex += 1
            Next
        Catch objException As Exception
            Log.WriteError("Unable to write info", objException, logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
        End Try
        Log.TraceEnd(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
#End Region

#Region "Internal routines"
    ''' <summary>
    ''' Returns True as soon as strIn contains one of the nine reserved characters that is not in
    ''' the comma-separated lstOk list. An empty strIn returns False.
    ''' </summary>
    Friend Shared Function HasNotAllowedCharacters(ByVal strIn As String, Optional ByVal lstOk As String = "") As Boolean
        Log.TraceStart(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, strIn & "|" & lstOk)
        ' Splitting on commas gives the nine single-character entries \ / : * ? < > | and the
        ' double quote; a comma cannot be listed or exempted this way.
        Dim notAllowed As String = "\,/,:,*,?,<,>,|,"""

        Dim lst() As String = Split(notAllowed, ",")
        Dim allow() As String = Nothing
        If Not lstOk = "" Then
            allow = Split(lstOk, ",")
        End If
        For Each t As String In lst
            ' InStr returns a position, and any non-zero position counts as True. With lstOk "\,:"
            ' the string "a:b" has ':' exempted and passes.
            If InStr(strIn, t) Then
                Dim isAllowed As Boolean = False
                If Not IsNothing(allow) Then
                    For Each c In allow
                        If c = t Then
                            isAllowed = True
                        End If
                    Next
                End If
                If Not isAllowed Then
                    Log.TraceEnd(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, strIn & "|" & lstOk & "|TRUE")
                    Return True
                End If
            End If
        Next
        Log.TraceEnd(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, strIn & "|" & lstOk & "|FALSE")
        Return False

    End Function

    ''' <summary>
    ''' Compares one character at a time, so "a.b.c" with '.' gives 2 and an empty string gives 0.
    ''' </summary>
    Friend Shared Function CountInString(ByVal strOne As String, ByVal c As Char) As Integer
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, strOne & "|" & c.ToString)
        Dim i = 0
        Dim ans = 0
        While i < strOne.Length
            Dim chr As Char = Convert.ToChar(strOne.Substring(i, 1))
            If chr = c Then
                ans += 1
            End If
            i += 1
        End While
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, strOne & "|" & c.ToString & "|" & ans.ToString)
        Return ans

    End Function

    ''' <summary>
    ''' Accepts a drive path such as "C:" or "C:\Parts" or a UNC path such as "\\srv\share";
    ''' anything else returns False.
    ''' </summary>
    Friend Shared Function IsValidFolderName(ByVal fldr As String) As Boolean
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, fldr)
        ' This first pass exempts only backslash and colon, so every other reserved character is
        ' rejected anywhere in the path.
        If HasNotAllowedCharacters(fldr, "\,:") Then
            Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, fldr & "|FALSE")
            Return False
        End If

        If fldr.Length < 2 Then
            Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, fldr & "|FALSE")
            Return False
        End If
        ''must specify drive or be UNC
        If InStr(fldr, "\\") = 1 Then ''UNC
            ' Length 3 is the minimum, so a bare "\\" fails here.
            If fldr.Length < 3 Then
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, fldr & "|FALSE")
                Return False
            End If
            Dim noPrefix = fldr.Substring(2)
            ' After the leading pair, a doubled backslash anywhere fails the name, so "\\srv\\x"
            ' is rejected.
            If InStr(noPrefix, "\\") > 0 Then
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, fldr & "|FALSE")
                Return False
            End If
            ' In the UNC remainder only backslashes are exempt, so a colon such as in "\\srv\c:"
            ' is rejected.
            If HasNotAllowedCharacters(noPrefix, "\") Then
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, fldr & "|FALSE")
                Return False
            End If
        Else
            ' The length check above guarantees at least two characters, so both Substring calls
            ' are in range.
            Dim chr = fldr.Substring(0, 1)
            Dim sep = fldr.Substring(1, 1)
            ''must be letter at the beginning
            If Not isAlphaChar(chr) Then
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, fldr & "|FALSE")
                Return False
            End If
            If Not sep = ":" Then
                Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, fldr & "|FALSE")
                Return False
            End If
            If fldr.Length > 2 Then
                ' A third character must be a backslash, so "C:Parts" fails while "C:" alone
                ' passes.
                If Not fldr.Substring(2, 1) = "\" Then
                    Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, fldr & "|FALSE")
                    Return False
                End If
                If fldr.Length > 3 Then
                    ' Past the drive root only backslashes are exempt, so a second colon is
                    ' rejected.
                    If HasNotAllowedCharacters(fldr.Substring(3), "\") Then
                        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, fldr & "|FALSE")
                        Return False
                    End If
                End If
            End If
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, fldr & "|TRUE")
        Return True

    End Function


    ''' <summary>
    ''' True only for a single Latin letter A to Z in either case; longer strings, digits and other
    ''' alphabets give False.
    ''' </summary>
    Friend Shared Function isAlphaChar(ByVal strC As String) As Boolean
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, strC)
        Dim ans As Boolean = False
        Dim myC As String = strC.ToUpper
        Select Case myC
            Case "A"
                ans = True
            Case "B"
                ans = True
            Case "C"
                ans = True
            Case "D"
                ans = True
            Case "E"
                ans = True
            Case "F"
                ans = True
            Case "G"
                ans = True
            Case "H"
                ans = True
            Case "I"
                ans = True
            Case "J"
                ans = True
            Case "K"
                ans = True
            Case "L"
                ans = True
            Case "M"
                ans = True
            Case "N"
                ans = True
            Case "O"
                ans = True
            Case "P"
                ans = True
            Case "Q"
                ans = True
            Case "R"
                ans = True
            Case "S"
                ans = True
            Case "T"
                ans = True
            Case "U"
                ans = True
            Case "V"
                ans = True
            Case "W"
                ans = True
            Case "X"
                ans = True
            Case "Y"
                ans = True
            Case "Z"
                ans = True
        End Select
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, strC & "|" & ans.ToString)
        Return ans
    End Function

    ''' <summary>
    ''' Reads the declared character length of a column from INFORMATION_SCHEMA.COLUMNS, or 0 when
    ''' nothing is returned. SQL Server reports -1 for MAX-length columns, and that value is
    ''' returned unchanged.
    ''' </summary>
    Friend Shared Function GetFieldLength(ByVal tableName As String, ByVal fieldName As String) As Integer
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, tableName & "|" & fieldName)
        Dim ans As Integer = 0
        ' Table and column names are matched without a schema, and single quotes in either are
        ' doubled for the SQL literals.
        Dim strSQL As String = "SELECT CHARACTER_MAXIMUM_LENGTH FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '" & Replace(tableName, "'", "''") & "' AND COLUMN_NAME = '" & Replace(fieldName, "'", "''") & "'"
        Dim s = SharedCode.DBConnection.GetValue(strSQL)
        If Not s = "" Then
            ans = Convert.ToInt32(s)
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, tableName & "|" & fieldName & "|" & ans.ToString)
        Return ans

    End Function

    Friend Shared Sub DropTable(ByVal tableName As String)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, tableName)
        ' A closing bracket in the name is doubled so the name stays inside the bracket quoting,
        ' and the table is dropped from the dbo schema.
        Dim cmd As String = "DROP TABLE [DBO].[" & Replace(tableName, "]", "]]") & "]"
        SharedCode.DBConnection.ExecuteCommand(cmd)
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, tableName)
    End Sub


    ''' <summary>
    ''' Collects today's matching log files from the temp folder into a dated subfolder, zips that
    ''' folder, deletes it, and returns the zip path. The path is returned even when the zip could
    ''' not be created, with the failure logged.
    ''' </summary>
    Friend Shared Function GetDbWorksLog() As String
        SharedCode.Log.TraceStart(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")

        Dim filesToAdd As New List(Of String)
        ''get file info for logs written today
        Dim filter = SharedCode.General_Library.GetDateAndTimeString.Substring(0, 8)
        For Each f In My.Computer.FileSystem.GetDirectoryInfo(System.IO.Path.GetTempPath).GetFiles(String.Format("DBWORKS_{0}*.LOG", filter))
            filesToAdd.Add(f.FullName)
        Next

        Dim copyToDir = System.IO.Path.Combine(System.IO.Path.GetTempPath, String.Format("DBWorks_Logs_{0}", filter))
        System.IO.Directory.CreateDirectory(copyToDir)

        For Each f In filesToAdd
            Dim shortFileName = System.IO.Path.GetFileName(f)
            Try
                ' Copies without overwrite. A file that cannot be copied is logged and skipped,
                ' and the rest still go into the zip.
                System.IO.File.Copy(f, System.IO.Path.Combine(copyToDir, shortFileName))
            Catch ex As Exception
                SharedCode.Log.WriteError(ex, String.Format("Unable to copy file {0} -> {1}", f, copyToDir), logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
            End Try

        Next

        Dim ansAsZipFileName = System.IO.Path.Combine(System.IO.Path.GetTempPath, String.Format("DaldeRio_Pdm_Logs_{0}.zip", filter))
        Try
            System.IO.Compression.ZipFile.CreateFromDirectory(copyToDir, ansAsZipFileName)
        Catch ex As Exception
            SharedCode.Log.WriteError(ex, String.Format("Unable to create zip file {0}", ansAsZipFileName), logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
        End Try
        Try
            ' Deletes the copy folder and its contents; a failure is logged, and the zip path is
            ' still returned.
            System.IO.Directory.Delete(copyToDir, True)
        Catch ex As Exception
            SharedCode.Log.WriteError(ex, String.Format("Unable to delete folder {0}", copyToDir), logSource, Reflection.MethodBase.GetCurrentMethod.ToString)
        End Try


        SharedCode.Log.TraceEnd(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, ansAsZipFileName)
        Return ansAsZipFileName

    End Function


    ''' <summary>
    ''' True only if every character is 0 to 9, so signs, spaces and decimal points give False. An
    ''' empty string runs no iterations and gives True.
    ''' </summary>
    Friend Shared Function IsNumber(ByVal val As String) As Boolean
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, val)
        Dim foundText As Boolean = False
        For i As Integer = 1 To val.Length
            Select Case Mid(val, i, 1)
                Case "0"

                Case "1"

                Case "2"

                Case "3"

                Case "4"

                Case "5"

                Case "6"

                Case "7"

                Case "8"

                Case "9"

                Case Else
                    foundText = True
                    Exit For
            End Select
        Next
        Dim ans As Boolean = True
        If foundText Then
            ans = False
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, val & "|" & ans)
        Return ans
    End Function
    ''' <summary>
    ''' Leaves runs of digits bare and wraps each run of other characters in double quotes. Input
    ''' made only of digits, or already containing a double quote, is returned unchanged.
    ''' </summary>
    Friend Shared Function GetStringInQuotes(val As String) As String
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, val)
        Dim ans As String = ""

        If IsNumber(val) Then
            ans = val
        Else
            If InStr(val, Chr(34)) > 0 Then '" then do the mid check for numbers - assume formatted for sql...
                ans = val
            Else
                ' Traced for "AB12C": A opens a quote, giving "A; B adds to it; 1 closes the
                ' quote, giving "AB"1; 2 is appended; C opens a new quote, giving "AB"12"C; the
                ' final step closes it as "AB"12"C".
                Dim inNumber As Boolean = False

                Dim cntr As Integer = 1
                Dim quoteAdded As Boolean = False
                While cntr <= val.Length
                    Dim ltr As String = Mid(val, cntr, 1)
                    Dim ltrIsNumber As Boolean = IsNumber(ltr)
                    Log.WriteDebug(cntr & ": " & ltr & vbTab & "inNumber: " & inNumber.ToString & vbTab & "isNumber: " & ltrIsNumber.ToString & vbTab & "quoteAdded: " & quoteAdded.ToString, logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, val)
                    If inNumber Then
                        If ltrIsNumber Then
                            ans = ans & ltr
                        Else
                            inNumber = False
                            ans = ans & Chr(34) & ltr
                            quoteAdded = True
                        End If
                    Else
                        If ltrIsNumber Then
                            inNumber = True
                            If quoteAdded Then
                                ans = ans & Chr(34) & ltr
                                quoteAdded = False
                            Else
                                ans = ans & ltr
                            End If
                        Else
                            If quoteAdded Then
                                ans = ans & ltr
                            Else
                                ans = ans & Chr(34) & ltr
                                quoteAdded = True
                            End If

                        End If
                    End If
                    Log.WriteDebug(ans, logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, val)
                    cntr += 1
                End While
                ' Closes a quote left open when the input ends with a non-digit run.
                If quoteAdded Then
                    ans = ans & Chr(34)
                    quoteAdded = False
                End If
            End If
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, ans)
        Return ans
    End Function
#End Region

#Region "Save as and rename dialogs"
    ''public facing, v2.4.4 - 4th October 2018
    Public Function SaveFileName(Optional root As String = "", Optional filter As String = "", Optional defaultName As String = "") As String
        ' Public entry that sets the application context and delegates to IntSaveFileName; it
        ' returns "" when the user cancels.
        SharedCode.SetApplication(AppName)
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, root & "|" & filter & "|" & defaultName)
        Dim ans As String = IntSaveFileName(root, filter, defaultName)
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, root & "|" & filter & "|" & defaultName & "|" & ans)
        Return ans
    End Function

    ''' <summary>
    ''' Shows the system save dialog starting in root, or "C:" when root is empty. A filter or
    ''' default name is applied only when it is given.
    ''' </summary>
    Friend Shared Function IntSaveFileName(Optional root As String = "", Optional filter As String = "", Optional defaultName As String = "") As String
        Log.TraceStart(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, root & "|" & filter & "|" & defaultName)
        Dim useRoot As String = root
        Dim useFilter As String = filter
        Dim useDefaultName As String = defaultName
        If useRoot = "" Then
            useRoot = "C:"
        End If

        Dim ans As String = ""
        Dim dlg As New Microsoft.Win32.SaveFileDialog

        dlg.InitialDirectory = useRoot

        If Not useFilter = "" Then
            dlg.Filter = useFilter
        End If

        If Not useDefaultName = "" Then
            dlg.FileName = useDefaultName
        End If

        ' ShowDialog returns a nullable Boolean, and only a True result copies the chosen file
        ' name into ans.
        If dlg.ShowDialog().Value Then
            ans = dlg.FileName
        End If
        Log.TraceEnd(logSource, Reflection.MethodBase.GetCurrentMethod.ToString, root & "|" & filter & "|" & defaultName & "|" & ans)
        Return ans
    End Function

#End Region

    ''' <summary>
    ''' Overwrites the log options file with "DEBUG 1|0" and "INFO 1|0" lines taken from the
    ''' logger's current state; if the file cannot be opened, the error is logged and nothing is
    ''' written.
    ''' </summary>
    Friend Shared Sub SetLogOptions()
        SharedCode.Log.TraceStart(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ''open the log options file for write/create
        Dim sw As IO.StreamWriter
        Try
            sw = My.Computer.FileSystem.OpenTextFileWriter(LogOptionsFile, False, System.Text.Encoding.ASCII)
        Catch ex As Exception
            SharedCode.Log.WriteError("Unable to write to file file: " & LogOptionsFile, ex, logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Exit Sub
        End Try
        If SharedCode.Log.IsDebugEnabled Then
            sw.WriteLine("DEBUG 1")
        Else
            sw.WriteLine("DEBUG 0")
        End If
        If SharedCode.Log.IsInfoEnabled Then
            sw.WriteLine("INFO 1")
        Else
            sw.WriteLine("INFO 0")
        End If
        sw.Close()
        sw = Nothing
        SharedCode.Log.TraceEnd(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
    ''' <summary>
    ''' Builds a yyyyMMdd_HHmmss string by reading the date and time parts separately and
    ''' left-padding single digits, so hour 9 becomes "09".
    ''' </summary>
    Friend Shared Function GetDateTimeString() As String
        SharedCode.Log.TraceStart(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim y, m, d, hr, min, sec As String
        y = Year(Now).ToString
        m = Month(Now).ToString
        d = Day(Now).ToString
        hr = Hour(Now).ToString
        min = Minute(Now).ToString
        sec = Second(Now).ToString
        If m.Length = 1 Then m = "0" & m
        If d.Length = 1 Then d = "0" & d
        If hr.Length = 1 Then hr = "0" & hr
        If min.Length = 1 Then min = "0" & min
        If sec.Length = 1 Then sec = "0" & sec
        Dim ans = y & m & d & "_" & hr & min & sec
        SharedCode.Log.TraceEnd(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, ans.ToString)
        Return ans
    End Function
#Region "Candidates to move to dalderio Pdm shared code"
    ''' <summary>
    ''' Passes the option name straight to the options API after setting the application context.
    ''' </summary>
    Public Shared Function GetDaldeRioPdmOption(ByVal fld As String) As String
        SharedCode.SetApplication(AppName)
        Return SharedCode.MyMwPdmApi.GetOption(fld)
    End Function
    ''' <summary>
    ''' Declares no return type, so callers receive the group value as Object.
    ''' </summary>
    Public Shared Function GetMyDbwarmGroup()
        SharedCode.SetApplication(AppName)
        Return SharedCode.MyMwPdmApi.MyDbwarmGroup
    End Function
    ''' <summary>
    ''' Returns True only when the query passes IsQuerySafe and an AUTONUMBER row has exactly this
    ''' description. Quotes in the name are doubled, and a query judged unsafe returns False.
    ''' </summary>
    Public Shared Function FormatExists(ByVal fName As String) As Boolean
        SharedCode.SetApplication(AppName)
        Dim strSQL = "SELECT DESCRIPTION FROM AUTONUMBER WHERE DESCRIPTION = '" & fName.Replace("'", "''") & "'"
        Dim ans = True
        If SharedCode.DBConnection.IsQuerySafe(strSQL) Then
            If SharedCode.DBConnection.GetValue(strSQL) = "" Then
                ans = False
            End If
        Else
            ans = False
        End If
        Return ans
    End Function
#End Region

    ''' <summary>
    ''' The resolver helper is created on first use and reused by every later resolve event.
    ''' </summary>
    Private Shared Property _asmResolveHelp As AssemblyResolverHelper
    Private Shared ReadOnly Property AsmResolveHelp As AssemblyResolverHelper
        Get
            If IsNothing(_asmResolveHelp) Then _asmResolveHelp = New AssemblyResolverHelper
            Return _asmResolveHelp
        End Get
    End Property

    ''' <summary>
    ''' Uses the short name, the text before the first comma of the requested display name, or the
    ''' whole name when it has none. Returning Nothing leaves the assembly unresolved.
    ''' </summary>
    Private Shared Function MyResolveEventHandler(sender As Object, args As ResolveEventArgs) As System.Reflection.Assembly
        Dim shortName As String = args.Name.Split(","c)(0)
        Dim doLogging As Boolean = True
        ' For these two names, resolution runs with no Log calls, and doLogging False is passed to
        ' the helper as well.
        Select Case shortName.ToUpper
            Case "NLOG"
                doLogging = False
            Case "GARVAREN.COMMON"
                doLogging = False
        End Select

        If doLogging Then Log.TraceStart("Shared_Code", System.Reflection.MethodBase.GetCurrentMethod.ToString, shortName)
        Dim ans As System.Reflection.Assembly = AsmResolveHelp.ResolveThis(shortName, doLogging)
        If doLogging Then
            If IsNothing(ans) Then
                Log.TraceEnd(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, shortName & "|Not Resolved")
            Else
                Log.TraceEnd(logSource, System.Reflection.MethodBase.GetCurrentMethod.ToString, shortName & "|Resolved")
            End If

        End If

        Return ans
    End Function

End Class
