// Stand-in for the QLM licence library that GARVAREN.QlmLicensor asks for a licence. The real
// library and its licence server can't be had here, so this one always refuses: no key, file,
// setting or date makes it grant a licence. It fills the error message the caller shows.
namespace GARVAREN.Soraco
{
    public class ProductDefinition
    {
        public ProductDefinition(string productName, string productAlias, int majorVersion, int minorVersion)
        {
            ProductName = productName;
            ProductAlias = productAlias;
        }

        public string ProductName { get; private set; }
        public string ProductAlias { get; private set; }
    }

    public static class GarvarenQlmLicensing
    {
        public static bool GetTheLicense(string licFile, string appName, ProductDefinition product, ref string errMsg)
        {
            errMsg = "No licence for " + product.ProductAlias + ": the licence library is not available on this machine.";
            return false;
        }
    }
}
