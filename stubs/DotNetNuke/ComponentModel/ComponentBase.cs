// Stand-in for the platform's component registry: one shared instance of a concrete type per contract.
namespace DotNetNuke.ComponentModel
{
    public abstract partial class ComponentBase<TContract, TType> where TType : class, TContract, new()
    {
        private static TContract _instance = new TType();

        public static TContract Instance
        {
            get { return _instance; }
        }
    }
}
