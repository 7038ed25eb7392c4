using System.IO;
using Xunit;

/// <summary>The next revision of the plain revision list (LST_DIR\REVISION.LST).</summary>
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
}
