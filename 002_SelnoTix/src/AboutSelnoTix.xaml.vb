' Builds an About window that gathers diagnostic facts about the running application: its version,
' script file versions, option flags, customization checks and database counts. It shows each
' block in a text box and collects the same lines into a tab-separated report held in EmailText.
' The Loaded handler does all of the gathering once, reading options and environment values
' through MyMwPdmApi and counts through DBConnection. The email button writes that report to a
' temporary file, then drives a COM mail application to open a new message with the file, a zip of
' the day's log files and one further log attached. The window position is restored on load and
' saved on close.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows
Imports SharedCode

Partial Public Class AboutSelnoTix

    ''' <summary>
    ''' Report text sent with the email; it grows by one line per AddToEmailText call and
    ''' CreateTxtFile writes it out, so it is only complete once the Loaded handler has run.
    ''' </summary>
    Private Property EmailText As String = ""
    ''' <summary>
    ''' Set after the first full load so the gathering runs once per window instance.
    ''' </summary>
    Private Property ILoaded As Boolean = False

    ''' <summary>
    ''' WPF can raise Loaded more than once for the same window, and without the ILoaded guard every
    ''' repeat would append a second copy of all report lines to EmailText.
    ''' </summary>
    Private Sub AboutSelnoTix_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, "")

        If Not ILoaded Then
            WinPositions.LoadWindowPosition(Me)

            ' Report lines follow the order of these calls, so the user, group and application
            ' lines come before the version lines even though the screen shows the version first.
            AddToEmailText("User Name:", Application.MyUserName)
            AddToEmailText("DBWARM Group:", Application.MyDBWarmGroup)

            Dim pfvVersion As String = GetFormattedVersion()
            Dim pstrPdmVersion As String = MyMwPdmApi.GetEnvironmentVariable("DaldeRioPDMVersion")
            Dim pstrScriptVersions As String = GetScriptVersions()
            Dim pstrOptions As String = GetOptionSettings()
            Dim pstrCustomScripting As String = GetCustomScriptingSettings()
            Dim pstrDescription As String = GetDescription()

            ' These four values go into the report only; none of them is shown in the window's
            ' text boxes.
            AddToEmailText("DaldeRio PDM Application:", MyMwPdmApi.GetEnvironmentVariable("DBWorksApplicationName"))
            AddToEmailText("CAD Application Name:", MyMwPdmApi.GetEnvironmentVariable("DBWorksCADApplicationName"))
            AddToEmailText("CAD Application Version:", MyMwPdmApi.GetEnvironmentVariable("DBWorksCADApplicationVersion"))
            AddToEmailText("64 vs 32 bit:", MyMwPdmApi.GetEnvironmentVariable("DBWorksIsx64"))

            txtName.Text = "SelnoTix Version: " & pfvVersion
            AddToEmailText("SelnoTix Version:", pfvVersion)

            txtPdmVersion.Text = "DaldeRio PDM Version: " & pstrPdmVersion
            AddToEmailText("DaldeRio PDM Version:", pstrPdmVersion)

            txtScriptVersions.Text = pstrScriptVersions
            ' The multi-line blocks are added with an empty field, so only the first line of each
            ' block starts with a tab and the lines after it keep their own layout.
            AddToEmailText("", pstrScriptVersions)

            txtOptions.Text = pstrOptions
            AddToEmailText("", pstrOptions)

            txtCustomScripting.Text = pstrCustomScripting
            AddToEmailText("", pstrCustomScripting)

            txtDescription.Text = pstrDescription
            AddToEmailText("", pstrDescription)

            ' Set only after every value has been added, so the guard covers the whole report.
            ILoaded = True

        End If

        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, "")
    End Sub
    Private Function GetFormattedVersion() As String
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, "")

        Dim pstrBuild As String = My.Application.Info.Version.Build.ToString
        Dim pstrMajor As String = My.Application.Info.Version.Major.ToString
        Dim pstrMinor As String = My.Application.Info.Version.Minor.ToString
        Dim pstrRevision As String = My.Application.Info.Version.Revision.ToString

        If pstrBuild.Length = 1 Then pstrBuild = "0" & pstrBuild

        If pstrMinor.Length = 1 Then pstrMinor = "0" & pstrMinor

        Dim pstrFormattedVersion As String = pstrMajor & "." & pstrMinor & "." & pstrBuild

        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, pstrFormattedVersion)
        Return pstrFormattedVersion
    End Function
    ''' <summary>
    ''' Composes the OTHER block from environment values, option flags and two counts on the
    ''' AUTONUMBER table. Each line is joined with vbNewLine and the optional lines are added only
    ''' when their condition holds.
    ''' </summary>
    Private Function GetDescription() As String
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, "")


        Dim pstrDescription As String = ""

        Dim pblnIsAclEnabled As Boolean
        Dim pblnIsDBWAclServerEnabled As Boolean

        Dim pblnSaveConfigsAsDistinctRecords As Boolean = False

        If MyMwPdmApi.GetOption("SAVE_CONFIGURATIONS_AS_DISTINCT_RECORDS").ToString = "1" Then
            pblnSaveConfigsAsDistinctRecords = True
        End If

        ' The DBWAclServer option is read only when OK_ACQUIRE_FILE is "1"; otherwise both flags
        ' are forced to False.
        If MyMwPdmApi.GetOption("OK_ACQUIRE_FILE") = "1" Then
            pblnIsAclEnabled = True
            If MyMwPdmApi.GetOption("OK_USE_DBWACLSERVER") = "1" Then
                pblnIsDBWAclServerEnabled = True
            End If
        Else
            pblnIsAclEnabled = False
            pblnIsDBWAclServerEnabled = False
        End If

        ' Three outcomes: both options "1" gives the DBWAclServer Enabled line, OK_ACQUIRE_FILE
        ' alone gives the DBWServer Enabled line, and anything else gives the Disabled line.
        Dim pstrAclServer As String = ""
        If pblnIsAclEnabled Then
            If pblnIsDBWAclServerEnabled Then
                pstrAclServer = "Protect File Permissions (DBWAclServer): Enabled"
            Else
                pstrAclServer = "Protect File Permissions (DBWServer): Enabled"
            End If
        Else
            pstrAclServer = "Protect File Permissions (DBWAclServer): Disabled"
        End If


        Dim pintTotalFormats As Long = 0
        Dim pintEnabledFormats As Long = 0

        Dim pstrSql As String = "SELECT COUNT(*) FROM AUTONUMBER"

        ' The scalar result is converted to a Long, so the count query must return a numeric
        ' value.
        pintTotalFormats = Convert.ToInt64(DBConnection.GetValue(pstrSql))

        ' The enabled count is queried only when the table has rows. A row counts as enabled when
        ' HiddenInUI is null or is neither 1 nor -1; rows with null, 0, 1 and -1 give "Number of
        ' Formats: 4 (2 enabled)".
        If pintTotalFormats > 0 Then
            pstrSql = "SELECT COUNT(*) FROM AUTONUMBER WHERE HiddenInUI IS NULL OR (HiddenInUI <> 1 AND HiddenInUI <> -1)"
            pintEnabledFormats = Convert.ToInt64(DBConnection.GetValue(pstrSql))
        End If

        pstrDescription = "OTHER" & vbNewLine _
            & "DaldeRio PDM Application: " & MyMwPdmApi.GetEnvironmentVariable("DBWorksApplicationName") & vbNewLine _
            & "Main DSN Connection: " & MyMwPdmApi.GetEnvironmentVariable("DBWorksConnectionDSN") & vbNewLine _
            & "DBWCust DSN Connection: " & MyMwPdmApi.GetEnvironmentVariable("DBWorksConnectionDBWCustDSN") & vbNewLine _
            & "Global Parameters Path: " & MyMwPdmApi.GlobalParametersPath & vbNewLine _
            & pstrAclServer

        ' This line appears only when SAVE_CONFIGURATIONS_AS_DISTINCT_RECORDS is exactly "1".
        If pblnSaveConfigsAsDistinctRecords Then
            pstrDescription = pstrDescription & vbNewLine & "Configurations Saved as Distinct Records"
        End If

        pstrDescription = pstrDescription & vbNewLine _
            & "Number of Formats: " & pintTotalFormats.ToString & " (" & pintEnabledFormats & " enabled)"

        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, pstrDescription)
        Return pstrDescription
    End Function
    ''' <summary>
    ''' Builds the SCRIPT VERSIONS block from a fixed list of script files. A missing file or one
    ''' without a version line leaves its value empty after the tab, and the tab counts only line
    ''' the columns up on screen.
    ''' </summary>
    Public Function GetScriptVersions() As String
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, "")


        Dim pstrScriptVersions As String = ""

        Dim pstrSelnoTix As String = GetThisScriptVersion("SelnoTix.LIB")
        Dim pstrDataEntrLIB As String = GetThisScriptVersion("DataEntr.LIB")

        Dim pstrDataEntrLST As String = GetThisScriptVersion("DataEntr.LST")
        Dim pstrOnAddDocumentLST As String = GetThisScriptVersion("OnAddDocument.LST")
        Dim pstrDataEntrGenericLST As String = GetThisScriptVersion("DataEntr_Generic.LST")
        Dim pstrOnSaveAsLST As String = GetThisScriptVersion("OnSaveAs.lst")
        Dim pstrOnCancelLST As String = GetThisScriptVersion("OnCancel.LST")

        pstrScriptVersions = "SCRIPT VERSIONS" & vbNewLine _
            & "SelnoTix.LIB:" & vbTab & pstrSelnoTix & vbNewLine _
            & "DataEntr.LIB:" & vbTab & vbTab & pstrDataEntrLIB & vbNewLine _
            & "DataEntr.LST:" & vbTab & vbTab & pstrDataEntrLST & vbNewLine _
            & "OnAddDocument.LST:" & vbTab & pstrOnAddDocumentLST & vbNewLine _
            & "DataEntr_Generic.LST:" & vbTab & pstrDataEntrGenericLST & vbNewLine _
            & "OnSaveAs.LST:" & vbTab & vbTab & pstrOnSaveAsLST & vbNewLine _
            & "OnCancel.LST:" & vbTab & vbTab & pstrOnCancelLST


        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, pstrScriptVersions)
        Return pstrScriptVersions
    End Function

    ''' <summary>
    ''' Reads scriptName from the LST_DIR folder and returns the second space-separated word of the
    ''' first line that starts with 'VERSION: in any case. It returns an empty string when LST_DIR
    ''' is empty, when the file does not exist, when it cannot be opened or when no line matches.
    ''' </summary>
    Public Function GetThisScriptVersion(ByVal scriptName As String) As String
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, scriptName)

        Dim pstrScriptVersion As String = ""

        Dim pstrLstFolder As String
        Dim pstrScriptFullPath As String

        pstrLstFolder = MyMwPdmApi.GetOption("LST_DIR")

        If pstrLstFolder <> "" Then

            ' LST_DIR may be stored with or without a trailing backslash, so one is added before
            ' the file name is appended.
            If Right(pstrLstFolder, 1) <> "\" Then pstrLstFolder = pstrLstFolder & "\"

            pstrScriptFullPath = pstrLstFolder & scriptName

            If My.Computer.FileSystem.FileExists(pstrScriptFullPath) Then

                Dim objReadFile As System.IO.StreamReader

                Try
                    ' The file is read as ASCII. On an open failure the function returns at once,
                    ' so no TraceEnd entry is logged for that call.
                    objReadFile = My.Computer.FileSystem.OpenTextFileReader(pstrScriptFullPath, System.Text.Encoding.ASCII)
                Catch ex As Exception
                    Return ""
                End Try


                Do While Not objReadFile.EndOfStream
                    Dim pstrNextLine As String = objReadFile.ReadLine()

                    ' InStr must return 1, so the marker has to start the line, and both sides are
                    ' compared in upper case. For example, "'Version: 2.14 beta" splits into
                    ' "'Version:", "2.14" and "beta", which gives "2.14".
                    If InStr(pstrNextLine.ToUpper, "'" & "VERSION: ") = 1 Then

                        Dim parrData() As String = Split(pstrNextLine, " ")
                        If UBound(parrData) > 0 Then
                            pstrScriptVersion = parrData(1)
                        End If

                        ' Only the first matching line is used, even if later lines also carry a
                        ' version.
                        Exit Do
                    End If
                Loop

                objReadFile.Close()
                objReadFile = Nothing

            End If
        End If

        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, scriptName & "|" & pstrScriptVersion)
        Return pstrScriptVersion

    End Function

    ''' <summary>
    ''' Turns option strings into True or False lines for the OPTIONS block. A simple flag is True
    ''' only for the exact value "1", so any other value, including an empty one, shows False.
    ''' </summary>
    Public Function GetOptionSettings() As String
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, "")

        Dim pstrOptions As String = ""


        Dim pstrDataEntrLST As String = MyMwPdmApi.GetOption("USE_CUSTOMIZED_DATA_ENTRY_SCRIPT_ON_SAVEAS")
        Dim pstrOnAddDocumentLST As String = MyMwPdmApi.GetOption("USE_CUSTOMIZED_SCRIPT_ON_ADD_DOCUMENT")
        Dim pstrDataEntrOnRename As String = MyMwPdmApi.GetOption("USE_DATAENTR_LST_ON_RENAME")

        Dim pstrSaveConfigurationsAsDistinctRecords As String = MyMwPdmApi.GetOption("SAVE_CONFIGURATIONS_AS_DISTINCT_RECORDS")
        Dim pstrManageAddConfigurationEvent As String = MyMwPdmApi.GetOption("MANAGE_ADD_CONFIGURATION_EVENT")
        Dim pstrDataEntrOnAddConfig As String = MyMwPdmApi.GetOption("USE_DATAENTR_LST_ON_ADD_CONFIGURATION_EVENT")

        Dim pintOkDrawingPartLinkMode As String = MyMwPdmApi.GetOption("OK_DRAWING_PART_LINK_MODE")
        Dim pintOkDrawingPartLinkModeAlwaysSaveAsAllLinkedDrawings As String = MyMwPdmApi.GetOption("OK_DRAWING_PART_LINK_MODE_ALWAYS_SAVE_AS_ALL_LINKED_DRAWINGS")
        Dim pintOkDrawingPartLinkModeAlwaysSaveAsAllLinkedDrawingsUseDataEntrLst As String = MyMwPdmApi.GetOption("OK_DRAWING_PART_LINK_MODE_ALWAYS_SAVE_AS_ALL_LINKED_DRAWINGS_USE_DATAENTR_LST")

        Dim pstrOnSaveAsLST As String = MyMwPdmApi.GetOption("USE_CUSTOMIZED_SCRIPT_ON_SAVEAS")
        Dim pstrOnCancelLST As String = MyMwPdmApi.GetOption("USE_CUSTOMIZED_SCRIPT_ON_CANCEL_EDIT")

        Dim pblnDataEntrLST = False
        Dim pblnOnAddDocument = False
        Dim pblnDataEntrRename = False

        Dim pblnDataEntrAddConfig = False
        Dim pblnDataEntrAddDrawing = False

        Dim pblnOnSaveAs = False

        Dim pblnOnCancel = False


        If pstrDataEntrLST = "1" Then pblnDataEntrLST = True
        If pstrOnAddDocumentLST = "1" Then pblnOnAddDocument = True
        If pstrDataEntrOnRename = "1" Then pblnDataEntrRename = True

        ' The add-configuration line is True only when all three options are "1"; if any one of
        ' them differs, it shows False.
        If pstrSaveConfigurationsAsDistinctRecords = "1" And pstrManageAddConfigurationEvent = "1" And pstrDataEntrOnAddConfig = "1" Then
            pblnDataEntrAddConfig = True
        End If

        ' Likewise, the add-drawing line needs all three drawing link options set to "1".
        If pintOkDrawingPartLinkMode = "1" And pintOkDrawingPartLinkModeAlwaysSaveAsAllLinkedDrawings = "1" And pintOkDrawingPartLinkModeAlwaysSaveAsAllLinkedDrawingsUseDataEntrLst = "1" Then
            pblnDataEntrAddDrawing = True
        End If

        If pstrOnSaveAsLST = "1" Then pblnOnSaveAs = True

        If pstrOnCancelLST = "1" Then pblnOnCancel = True

        ' Boolean.ToString gives "True" or "False" here, and the tab counts only align the columns
        ' on screen.
        pstrOptions = "OPTIONS" & vbNewLine _
            & "DataEntr.LST Enabled:" & vbTab & vbTab & pblnDataEntrLST.ToString & vbNewLine _
            & "OnAddDocument.LST Enabled:" & vbTab & pblnOnAddDocument.ToString & vbNewLine _
            & "DataEntr.LST on Rename Enabled:" & vbTab & pblnDataEntrRename.ToString

        pstrOptions = pstrOptions & vbNewLine _
            & "DataEntr.LST on Add Config Event:" & vbTab & pblnDataEntrAddConfig.ToString & vbNewLine _
            & "DataEntr.LST on Add Drawing Event:" & vbTab & pblnDataEntrAddDrawing.ToString

        pstrOptions = pstrOptions & vbNewLine _
            & "OnSaveAs.LST Enabled:" & vbTab & vbTab & pblnOnSaveAs.ToString & vbNewLine _
            & "OnCancel.LST Enabled:" & vbTab & vbTab & pblnOnCancel.ToString

        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, pstrOptions)
        Return pstrOptions
    End Function


    ''' <summary>
    ''' Reports whether the pre-event and post-event scripts in LST_DIR exceed fixed sizes and
    ''' whether their text loads the main library script. A missing file leaves both of its flags
    ''' False.
    ''' </summary>
    Public Function GetCustomScriptingSettings() As String

        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, "")

        Dim pstrContents As String = ""

        Dim pstrLstFolder As String = MyMwPdmApi.GetOption("LST_DIR")

        ' With no LST_DIR it returns a two-line block at once, without the TraceEnd entry.
        If pstrLstFolder = "" Then
            Return "CUSTOMIZATION" & vbNewLine _
                & "Unable to find LST_DIR"
        End If

        If Right(pstrLstFolder, 1) <> "\" Then pstrLstFolder = pstrLstFolder & "\"

        Dim pstrPreEventScript As String = pstrLstFolder & "DataEntr_PreEvent.LST"
        Dim pstrPostEventScript As String = pstrLstFolder & "DataEntr_PostEvent.LST"

        Dim pblnPreWasChanged = False
        Dim pblnPostWasChanged = False

        Dim pblnPreEventIsCalled = False
        Dim pblnPostEventIsCalled = False


        If My.Computer.FileSystem.FileExists(pstrPreEventScript) Then

            Dim pThisFileInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(pstrPreEventScript)
            Log.WriteInfo("DataEntr_PreEvent.LST Length: " & pThisFileInfo.Length.ToString)
            ' A file counts as changed only when its byte length is strictly greater than 1300;
            ' the length is also logged so the value can be checked.
            If pThisFileInfo.Length > 1300 Then pblnPreWasChanged = True

            Dim pstrText = ""
            ' Read errors are swallowed and leave pstrText empty, so an unreadable file is
            ' reported as not calling the library.
            Try
                Using objReader As New System.IO.StreamReader(pstrPreEventScript)
                    pstrText = objReader.ReadToEnd
                    objReader.Close()
                End Using
            Catch ex As Exception
            End Try

            ' The match ignores case but needs the exact form DBWLoadScript("SelnoTix.LIB"),
            ' including the double quotes and no spaces. Any other spacing is reported as not
            ' called.
            If pstrText.ToUpper.Contains(String.Format("DBWLoadScript({0}SelnoTix.LIB{1})", Chr(34), Chr(34)).ToUpper) Then
                pblnPreEventIsCalled = True
            End If

        End If

        If My.Computer.FileSystem.FileExists(pstrPostEventScript) Then

            Dim pThisFileInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(pstrPostEventScript)
            Log.WriteInfo("DataEntr_PostEvent.LST Length: " & pThisFileInfo.Length.ToString)
            ' Same test as the pre-event file, but with a threshold of 2850 bytes.
            If pThisFileInfo.Length > 2850 Then pblnPostWasChanged = True

            Dim pstrText = ""
            Try
                Using objReader As New System.IO.StreamReader(pstrPostEventScript)
                    pstrText = objReader.ReadToEnd
                    objReader.Close()
                End Using
            Catch ex As Exception
            End Try

            ' Uses the same exact-form, case-insensitive match as the pre-event check.
            If pstrText.ToUpper.Contains(String.Format("DBWLoadScript({0}SelnoTix.LIB{1})", Chr(34), Chr(34)).ToUpper) Then
                pblnPostEventIsCalled = True
            End If

        End If

        ' The Booleans are concatenated directly and appear as True or False.
        pstrContents = "CUSTOMIZATION" & vbNewLine _
            & "Custom Pre Event:" & vbTab & pblnPreWasChanged & vbNewLine _
            & "Custom Post Event:" & vbTab & pblnPostWasChanged & vbNewLine _
            & "Pre Event SelnoTix: " & vbTab & pblnPreEventIsCalled & vbNewLine _
            & "Post Event SelnoTix: " & vbTab & pblnPostEventIsCalled

        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, pstrContents)
        Return pstrContents
    End Function

    ''' <summary>
    ''' Writes EmailText to a file in the temp folder whose name carries the current date-time
    ''' string, and hands the full path back through the ByRef parameter so the caller can check
    ''' that the file exists and attach it.
    ''' </summary>
    Private Sub CreateTxtFile(ByRef txtFile As String)
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, txtFile)

        Dim pstrDateString As String = Application.GetDateTimeString

        Dim pstrTempFolder As String = My.Computer.FileSystem.SpecialDirectories.Temp
        If Right(pstrTempFolder, 1) <> "\" Then pstrTempFolder = pstrTempFolder & "\"

        txtFile = pstrTempFolder & "About SelnoTix_" & pstrDateString & ".TXT"

        Dim objWriteFile As System.IO.StreamWriter

        ' The writer opens in append mode, so if a file with the same name already exists, the
        ' report is added to the end of it rather than replacing it.
        objWriteFile = My.Computer.FileSystem.OpenTextFileWriter(txtFile, True, System.Text.Encoding.ASCII)
        objWriteFile.WriteLine(EmailText)


        objWriteFile.Close()

        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, txtFile)
    End Sub

    ''' <summary>
    ''' Builds the support message step by step, each step in its own Try. A failure in any step
    ''' before Display logs the error, drops the COM references and leaves the handler, so a later
    ''' step never runs on a half-built object.
    ''' </summary>
    Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs) Handles btnEmail.Click
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, "")

        Dim txtFile As String = ""

        CreateTxtFile(txtFile)

        ' The mail steps run only when CreateTxtFile produced a file; otherwise the handler just
        ' logs an error.
        If My.Computer.FileSystem.FileExists(txtFile) Then

            Dim objOutlook As Object = Nothing
            Dim objEmail As Object = Nothing

            Try
                ' The mail application is created late bound through COM, so its members are
                ' resolved at run time and a missing application surfaces here as an exception.
                objOutlook = CreateObject("Outlook.Application")
            Catch ex As Exception
                Log.WriteError("Unable to set Outlook object", ex, Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString)
                Exit Sub
            End Try

            Try
                objEmail = objOutlook.CreateItem(0)
            Catch ex As Exception
                Log.WriteError("Unable to create email object", ex, Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString)
                objOutlook = Nothing
                Exit Sub
            End Try

            Try
                With objEmail
                    .To = "support@vendor.example"
                    .Subject = "SelnoTix"

                    Dim pstrBody As String = "Hello," & vbNewLine & vbNewLine _
                        & "I'd like to report the following behavior with SelnoTix:"

                    .Body = pstrBody

                End With

            Catch ex As Exception
                Log.WriteError("Unable to configure email object", ex, Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString)
                objEmail = Nothing
                objOutlook = Nothing
                Exit Sub
            End Try

            Try
                ' The report file is attached first and stays on disk. The zip and the extra log
                ' are attached only when their paths are non-empty and the files exist.
                objEmail.Attachments.Add(txtFile, 1)

                Dim pstrLogsZipFile As String = GetZippedLogs()
                If pstrLogsZipFile <> "" AndAlso System.IO.File.Exists(pstrLogsZipFile) Then
                    objEmail.Attachments.Add(pstrLogsZipFile, 1)
                    ' The zip is deleted right after the Add call, so the attach has to come
                    ' first.
                    System.IO.File.Delete(pstrLogsZipFile)
                End If

                Dim pstrDbwLog As String = Application.GetDbWorksLog
                If pstrDbwLog <> "" AndAlso My.Computer.FileSystem.FileExists(pstrDbwLog) Then
                    objEmail.Attachments.Add(pstrDbwLog, 1)
                    ' The extra log file is deleted after being attached, in the same way as the
                    ' zip.
                    System.IO.File.Delete(pstrDbwLog)
                End If

            Catch ex As Exception
                Log.WriteError("Unable to add attachments", ex, Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString)
                objEmail = Nothing
                objOutlook = Nothing
                Exit Sub
            End Try

            Try
                ' The message is displayed for the user to finish and send; a display failure is
                ' logged, but the references are still released below.
                objEmail.Display()
            Catch ex As Exception
                Log.WriteError("Unable to display email", ex, Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString)
            End Try

            ' Releasing the references here ends this handler's hold on the COM objects on the
            ' success path as well.
            objEmail = Nothing
            objOutlook = Nothing

        Else
            Log.WriteError("Unable to create text file", Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString)
        End If

        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, "")
    End Sub

    ''' <summary>
    ''' Copies the day's log files into a new temp folder, zips that folder into the temp directory
    ''' and deletes the folder again. It returns the zip path, or an empty string when no log files
    ''' were found.
    ''' </summary>
    Private Function GetZippedLogs() As String
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString)

        Dim zipFilePath As String = ""

        ' Get the list of log files
        Dim fileList As List(Of String) = GetSelnoTixLogs()

        If fileList.Count > 0 Then
            ' Create a temporary folder to store the files
            Dim oriFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "SelnoTix_" & SharedCode.General_Library.GetDateAndTimeString)
            ' All files are copied flat into one folder, so two logs with the same name from
            ' different subfolders collide; File.Copy without overwrite then throws, and that file
            ' is logged and skipped.
            Directory.CreateDirectory(oriFolder)

            ' Copy the files to the temporary folder
            For Each logFile In fileList
                Dim fileName As String = Path.GetFileName(logFile)
                Try
                    File.Copy(logFile, IO.Path.Combine(oriFolder, fileName))
                Catch ex As Exception
                    Log.WriteError(ex, $"Unable to copy file: {logFile}", Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString)
                End Try
            Next

            ' Create a zip file from the temporary folder
            Dim logTimeOnly = SharedCode.General_Library.GetDateAndTimeString().Substring(0, 8)
            ' The zip name uses only the first eight characters of the date-time string, the same
            ' prefix GetSelnoTixLogs uses for its folder name. If creating the zip fails, the path
            ' is still returned, so the caller's File.Exists check decides whether to attach it.
            zipFilePath = IO.Path.Combine(IO.Path.GetTempPath(), $"SelnoTix_Logs_{logTimeOnly}.zip")
            Try
                System.IO.Compression.ZipFile.CreateFromDirectory(oriFolder, zipFilePath)
            Catch ex As Exception
                Log.WriteError(ex, $"Unable to create zip file: {oriFolder} -> {zipFilePath}", Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString)
            End Try

            ' Delete the temporary folder
            Try
                ' The copied folder is deleted recursively whether or not the zip was created, and
                ' a failure here is only logged.
                Directory.Delete(oriFolder, True)
            Catch ex As Exception
                Log.WriteError(ex, $"Unable to delete folder: {oriFolder}", Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString)
            End Try

        End If
        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, zipFilePath)
        Return zipFilePath

    End Function

    ''' <summary>
    ''' Lists the log files under the temp folder's DaldeRio_PDM\SelnoTix\&lt;date prefix&gt; path.
    ''' A missing folder gives an empty list.
    ''' </summary>
    Private Function GetSelnoTixLogs() As List(Of String)
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString)

        ' Get the list of SelnoTix log files
        Dim logFiles As New List(Of String)
        Dim logDate As String = SharedCode.General_Library.GetDateAndTimeString().Substring(0, 8)
        Dim logFolder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "DaldeRio_PDM", "SelnoTix", logDate)
        Dim logDirInfo As New DirectoryInfo(logFolder)
        If logDirInfo.Exists Then
            ' Only files one level down, inside the subfolders of the date folder, are collected;
            ' files directly in the date folder are not included.
            For Each subDir In logDirInfo.GetDirectories
                For Each logFileInfo In subDir.GetFiles
                    logFiles.Add(logFileInfo.FullName)
                Next
            Next
        End If

        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, logFiles.Count)
        Return logFiles
    End Function

    ''' <summary>
    ''' Appends one field, a tab and its value as a new line of EmailText; for example, ("User
    ''' Name:", "ab") followed by ("Group:", "g1") gives two lines, "User Name:&lt;tab&gt;ab" and
    ''' "Group:&lt;tab&gt;g1". The first call adds no leading newline.
    ''' </summary>
    Private Sub AddToEmailText(field As String, val As String)
        Log.TraceStart(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, field & "|" & val)

        Dim pstrTextLineToAdd As String = field & vbTab & val
        If EmailText = "" Then
            EmailText = pstrTextLineToAdd
        Else
            EmailText = EmailText & vbNewLine & pstrTextLineToAdd
        End If

        Log.TraceEnd(Me.GetType.FullName, MethodInfo.GetCurrentMethod.ToString, field & "|" & val)
    End Sub

    ''' <summary>
    ''' Saves the position that the Loaded handler restored, so the next window opens at the same
    ''' place.
    ''' </summary>
    Private Sub AboutSelnoTix_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        WinPositions.SaveWindowPosition(Me)
    End Sub
End Class
