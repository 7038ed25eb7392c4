using System.IO;
using Xunit;

/// <summary>The next revision, from the plain list (LST_DIR\REVISION.LST) or the phased scheme (PAR_DIR\ADV_REVISION.PAR).</summary>
public class RevisionSchemeTests
{
    public RevisionSchemeTests()
    {
        SharedCodeFixture.Use();
    }

    [Fact]
    public void ListWithSeveralEntriesStepsThroughTheListAndEndsWithNothing()
    {
        File.WriteAllLines(Path.Combine(SharedCodeFixture.Lists, "REVISION.LST"), new[] { "; revisions", "A", "\tB", "C" });
        RevisionScheme scheme = new RevisionScheme();

        Assert.Equal("A", scheme.FirstRev);
        Assert.Equal("B", scheme.GetNextSimpleRelease("A"));
        Assert.Equal("C", scheme.GetNextSimpleRelease("B"));
        Assert.Equal("", scheme.GetNextSimpleRelease("C"));
    }

    [Fact]
    public void PhasedSchemeStepsMajorRevisionsAndAddsMinorOnes()
    {
        File.WriteAllLines(Path.Combine(SharedCodeFixture.Gpp, "ADV_REVISION.PAR"), new[]
        {
            "REV_PHASE_B=1", "REV_PHASE_C=Y", "REV_SEPARATOR=.", "RevisionListB=A,B,C", "RevisionListC=1,2,3",
        });
        SharedCode.MyMwPdmApi.SetOption("USE_CUSTOMIZED_SCRIPT_ON_NEW_REVISION", "1");
        RevisionScheme scheme = new RevisionScheme();

        Assert.Equal("B", scheme.GetNextMajorRelease("A"));
        SharedCode.MyMwPdmApi.SetOption("USE_CUSTOMIZED_SCRIPT_ON_NEW_REVISION", "");
        Assert.Equal("B.1", scheme.GetNextMinorRelease("B"));
        Assert.Equal("B.2", scheme.GetNextMinorRelease("B.1"));
        Assert.Equal("C", scheme.GetNextMajorRelease("B.2"));
        Assert.Equal("", scheme.GetNextSimpleRelease("A"));
    }
}
