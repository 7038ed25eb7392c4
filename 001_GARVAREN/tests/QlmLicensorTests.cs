using GARVAREN;
using GARVAREN.Soraco;
using Xunit;

/// <summary>The licence answer is cached; a release only reopens a licence that was granted.</summary>
public class QlmLicensorTests
{
    private class CountingLicensor : QlmLicensor
    {
        public int Asked;
        protected override string LicFile { get { Asked++; return "SelnoTix.lic"; } }
        protected override ProductDefinition ProdDef { get { return new ProductDefinition("SelnoTix", "SelnoTix", 0, 0); } }
        protected override string AppName { get { return "DBWorks"; } }
        public string Error { get { return ErrMsg; } }
    }

    public QlmLicensorTests()
    {
        SharedCodeFixture.Use();
    }

    [Fact]
    public void RefusalIsAskedOnceAndKeptAfterARelease()
    {
        CountingLicensor licensor = new CountingLicensor();

        Assert.False(licensor.GetTheLicense());
        Assert.False(licensor.GetTheLicense());
        licensor.ReleaseLicense();
        Assert.False(licensor.GetTheLicense());

        Assert.Equal(1, licensor.Asked);
        Assert.Contains("SelnoTix", licensor.Error);
    }
}
