Imports System.IO
Imports System.Reflection
Imports GARVAREN.Common

''' <summary>
''' Test fixture: sets up SharedCode as SharedCode.Initialize does for SelnoTix (the NLog logger and
''' the Localization, marked initialized), but leaves out the window manager, whose WPF window
''' parameters can't load under Mono. NewHost starts a host session on a new temporary settings
''' folder (global parameters, users, lists, command log) and NewDatabase gives a test new
''' databases built from the shipped scripts.
''' </summary>
Public Class SharedCodeFixture
    Public Const App As String = "SelnoTix"
    Public Shared Property Folder As String

    Shared Sub New()
        Dim hub = GetType(SharedCode)
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Static
        Dim logger As ILogger = New GARVAREN_Logger_NLOG(App)
        CType(hub.GetField("AllLogs", flags).GetValue(Nothing), Dictionary(Of String, ILogger)).Add(App.ToUpper, logger)
        hub.GetField("AppName", flags).SetValue(Nothing, App.ToUpper)
        hub.GetField("_log", flags).SetValue(Nothing, logger)
        hub.GetField("_localizer", flags).SetValue(Nothing, New Localization(App))
        hub.GetField("isInitialized", flags).SetValue(Nothing, True)
    End Sub

    Public Shared ReadOnly Property Gpp As String
        Get
            Return Path.Combine(Folder, "gpp")
        End Get
    End Property
    Public Shared ReadOnly Property Lists As String
        Get
            Return Path.Combine(Folder, "lst")
        End Get
    End Property
    Public Shared ReadOnly Property CommandLog As String
        Get
            Return Path.Combine(Folder, "commands.log")
        End Get
    End Property

    ''' <summary>
    ''' A new host session on a new settings folder, with the given extra [Options] and
    ''' [Environment] lines ("NAME=value"); the user is "Test User".
    ''' </summary>
    Public Shared Sub NewHost(Optional options As String() = Nothing, Optional environmentLines As String() = Nothing)
        Folder = Path.Combine(Path.GetTempPath(), "selnotix-tests-" & Guid.NewGuid.ToString("N"))
        For Each d In {Gpp, Lists, Path.Combine(Folder, "users")}
            Directory.CreateDirectory(d)
        Next
        Dim lines As New List(Of String) From {"[Host]", "GlobalParametersPath=" & Gpp, "CommandLog=" & CommandLog,
            "[Environment]", "DBWorksConnectionDSN=DBWorks", "DBWorksConnectionDBWCustDSN=DBWCust", "DBWorksConnectionUID=pdm", "DBWorksConnectionPWD=secret"}
        If environmentLines IsNot Nothing Then lines.AddRange(environmentLines)
        lines.AddRange({"[Options]", "USER_NAME=Test User", "USERS_DIR=" & Path.Combine(Folder, "users"), "LST_DIR=" & Lists, "PAR_DIR=" & Gpp})
        If options IsNot Nothing Then lines.AddRange(options)
        File.WriteAllLines(Path.Combine(Folder, "settings.ini"), lines)
        Environment.SetEnvironmentVariable("MWPDMAPI_SETTINGS", Path.Combine(Folder, "settings.ini"))
        Environment.SetEnvironmentVariable("ODBCINI", Path.Combine(Folder, "odbc.ini"))
        GetType(SharedCode).GetField("_myMwPdmApi", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        NewDatabase()
    End Sub

    ''' <summary>
    ''' Points both data sources at new databases: the main one from the host's and the add-in's
    ''' scripts, then mainSql; DBWCust from its script, then custSql.
    ''' </summary>
    Public Shared Sub NewDatabase(Optional mainSql As String = "", Optional custSql As String = "")
        Dim scripts = Path.Combine(Path.GetDirectoryName(GetType(SharedCodeFixture).Assembly.Location), "Database")
        Dim name = Path.Combine(Folder, Guid.NewGuid.ToString("N"))
        File.WriteAllText(name & "-main.sql", mainSql)
        File.WriteAllText(name & "-cust.sql", custSql)
        File.WriteAllLines(Path.Combine(Folder, "odbc.ini"), {
            "[DBWorks]", "Database=" & name & "-main.db",
            "Setup=" & Path.Combine(scripts, "Host.sql") & ";" & Path.Combine(scripts, "SelnoTix.sql") & ";" & name & "-main.sql",
            "[DBWCust]", "Database=" & name & "-cust.db", "Setup=" & Path.Combine(scripts, "DBWCust.sql") & ";" & name & "-cust.sql"})
    End Sub
End Class
