using System;
using System.Globalization;
using System.IO;
using GARVAREN.Common;
using Xunit;

/// <summary>The logger's options file and the removal of old log folders.</summary>
public class LoggerTests
{
    private readonly string name = "LoggerTest" + Guid.NewGuid().ToString("N");
    private readonly string optionsFolder = Path.Combine(SharedCodeFixture.Folder, Guid.NewGuid().ToString("N"));

    public LoggerTests()
    {
        SharedCodeFixture.Use();
        Directory.CreateDirectory(optionsFolder);
    }

    [Fact]
    public void SavedOptionsAreReadBackBySeparateLogger()
    {
        GARVAREN_Logger_NLOG saved = new GARVAREN_Logger_NLOG(name);
        saved.SetLogOptionsFile(optionsFolder);
        saved.DisableDebugAndTraceLogging();
        saved.EnableInfoAndWarningLogging();
        saved.SetLogDays(3);
        saved.SetLogDays(99);
        saved.SaveLogOptionsToFile();

        GARVAREN_Logger_NLOG read = new GARVAREN_Logger_NLOG(name);
        read.EnableDebugAndTraceLogging();
        read.SetLogOptionsFile(optionsFolder);
        read.SetInitialLogDays();

        Assert.True(File.Exists(Path.Combine(optionsFolder, "MWPDM_" + name + "_LOG.PAR")));
        Assert.False(read.IsDebugEnabled());
        Assert.True(read.IsInfoEnabled());
        Assert.Equal(3, read.LogDays);
    }

    [Fact]
    public void RemoveOldLogsDeletesOnlyDateFoldersOlderThanTheLogDays()
    {
        string asmFolder = Path.Combine(Path.GetTempPath(), "DaldeRio_PDM", name);
        string old = Path.Combine(asmFolder, DateTime.Now.AddDays(-10).ToString("yyyyMMdd"), "120000");
        string recent = Path.Combine(asmFolder, DateTime.Now.AddDays(-2).ToString("yyyyMMdd"), "120000");
        Directory.CreateDirectory(old);
        Directory.CreateDirectory(recent);
        string thirteenthOfJanuary = Path.Combine(asmFolder, "20200113");
        Directory.CreateDirectory(thirteenthOfJanuary);
        File.WriteAllText(Path.Combine(old, "x.LOG"), "");

        GARVAREN_Logger_NLOG logger = new GARVAREN_Logger_NLOG(name);
        logger.SetLogDays(7);
        CultureInfo culture = CultureInfo.CurrentCulture;
        CultureInfo.CurrentCulture = new CultureInfo("en-GB");
        try { logger.RemoveOldLogs(); } finally { CultureInfo.CurrentCulture = culture; }

        Assert.False(Directory.Exists(Path.GetDirectoryName(old)));
        Assert.True(Directory.Exists(recent));
        Assert.False(Directory.Exists(thirteenthOfJanuary));
        Directory.Delete(asmFolder, true);
    }
}
