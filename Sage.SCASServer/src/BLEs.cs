// Business layer entities shared by the SCAS and SCPS services (Sage.SCPSServer references them here).
namespace BLEs
{
    /// <summary>
    /// Environment of the business layer.
    /// </summary>
    public static class Environment
    {
    }
}

namespace BLEs.Database
{
    /// <summary>
    /// A product's database model: the prefix of its XL_CONFIGURATION applications and the model
    /// version the services expect.
    /// </summary>
    public abstract class Product
    {
        public abstract string ModelPrefix { get; }
        public abstract string ExpectedModelVersion { get; }
    }

    public class ProductCS : Product
    {
        public override string ModelPrefix { get { return "CS"; } }
        public override string ExpectedModelVersion { get { return "12.0"; } }
    }
}
