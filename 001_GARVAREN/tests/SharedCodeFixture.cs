using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using GARVAREN.Common;

/// <summary>
/// Test fixture: sets up SharedCode as SharedCode.Initialize does for the application (the NLog
/// logger and the Localization, marked initialized), but leaves out the window manager, whose WPF
/// window parameters can't load under Mono. The host stand-in reads its settings from a temporary
/// folder (global parameters, users and list folders), and NewDatabase gives a test a fresh
/// database built from the shipped scripts.
/// </summary>
public static class SharedCodeFixture
{
    public const string App = "SelnoTix";
    public static readonly string Folder = Path.Combine(Path.GetTempPath(), "garvaren-tests-" + Guid.NewGuid().ToString("N"));
    public static readonly string Gpp = Path.Combine(Folder, "gpp");
    public static readonly string Users = Path.Combine(Folder, "users");
    public static readonly string Lists = Path.Combine(Folder, "lst");
    public static readonly string CommandLog = Path.Combine(Folder, "commands.log");
    private static readonly string Scripts = Path.Combine(Path.GetDirectoryName(typeof(SharedCodeFixture).Assembly.Location), "Database");

    static SharedCodeFixture()
    {
        foreach (string dir in new[] { Gpp, Users, Lists }) Directory.CreateDirectory(dir);
        File.WriteAllLines(Path.Combine(Folder, "settings.ini"), new[]
        {
            "[Host]", "GlobalParametersPath=" + Gpp, "Lang=EN", "CommandLog=" + CommandLog,
            "[Environment]", "DBWorksConnectionDSN=DBWorks", "DBWorksConnectionDBWCustDSN=DBWCust",
            "DBWorksConnectionUID=pdm", "DBWorksConnectionPWD=secret", "DBWorksApplicationName=DBWorks",
            "[Options]", "USER_NAME=Test.A User", "USERS_DIR=" + Users, "LST_DIR=" + Lists, "PAR_DIR=" + Gpp,
        });
        Environment.SetEnvironmentVariable("MWPDMAPI_SETTINGS", Path.Combine(Folder, "settings.ini"));
        Environment.SetEnvironmentVariable("ODBCINI", Path.Combine(Folder, "odbc.ini"));

        Type shared = typeof(SharedCode);
        BindingFlags flags = BindingFlags.NonPublic | BindingFlags.Static;
        ILogger logger = new GARVAREN_Logger_NLOG(App);
        ((Dictionary<string, ILogger>)shared.GetField("AllLogs", flags).GetValue(null)).Add(App.ToUpper(), logger);
        shared.GetField("AppName", flags).SetValue(null, App.ToUpper());
        shared.GetField("_log", flags).SetValue(null, logger);
        shared.GetField("_localizer", flags).SetValue(null, new Localization(App));
        shared.GetField("isInitialized", flags).SetValue(null, true);
    }

    /// <summary>Makes SharedCode ready; call it first in a test class's constructor.</summary>
    public static void Use() { }

    /// <summary>
    /// Points both data sources at new databases: the main one from the host's and the add-in's
    /// scripts, then mainSql; DBWCust from its script, then custSql.
    /// </summary>
    public static void NewDatabase(string mainSql = "", string custSql = "")
    {
        string name = Path.Combine(Folder, Guid.NewGuid().ToString("N"));
        File.WriteAllText(name + "-main.sql", mainSql);
        File.WriteAllText(name + "-cust.sql", custSql);
        File.WriteAllLines(Path.Combine(Folder, "odbc.ini"), new[]
        {
            "[DBWorks]", "Database=" + name + "-main.db",
            "Setup=" + Path.Combine(Scripts, "Host.sql") + ";" + Path.Combine(Scripts, "SelnoTix.sql") + ";" + name + "-main.sql",
            "[DBWCust]", "Database=" + name + "-cust.db", "Setup=" + Path.Combine(Scripts, "DBWCust.sql") + ";" + name + "-cust.sql",
        });
    }
}
