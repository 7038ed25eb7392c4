using System.Collections.Generic;
using System.IO;
using Xunit;

/// <summary>Host options and global parameter files, read through SharedCode.MyMwPdmApi.</summary>
public class HostOptionsTests
{
    public HostOptionsTests()
    {
        SharedCodeFixture.Use();
        File.WriteAllLines(Path.Combine(SharedCodeFixture.Gpp, "dbwapp.par"), new[]
        {
            "; comment line",
            "OK_DBWARM\t0",
            "no_db_directory   D:\\My Files ",
            "NO_DB_DIRECTORY E:\\Other",
            "LST_DIR C:\\not\\this\\one",
            "LONELY_NAME",
        });
    }

    [Fact]
    public void GetOptionFallsBackToDbwappParWhenTheHostHasNoValue()
    {
        Assert.Equal("0", SharedCode.MyMwPdmApi.GetOption("OK_DBWARM"));
        Assert.Equal(SharedCodeFixture.Lists, SharedCode.MyMwPdmApi.GetOption("LST_DIR"));
        Assert.Equal("", SharedCode.MyMwPdmApi.GetOption("LONELY_NAME"));
    }

    [Fact]
    public void GetOptionListReadsEveryValueOfTheOptionInFileOrder()
    {
        Assert.Equal(new List<string> { "D:\\My Files", "E:\\Other" }, SharedCode.MyMwPdmApi.GetOptionList("NO_DB_DIRECTORY"));
    }

    [Fact]
    public void TheUserFolderReplacesSpacesAndDotsInTheUserName()
    {
        Assert.Equal(Path.Combine(SharedCodeFixture.Users, "Test_A_User"), SharedCode.MyMwPdmApi.MyUserFolder);
    }
}
