// Stand-in for the platform's ServiceLocator: one shared instance of a contract, made by the locator's factory or as TSelf.
using System;

namespace DotNetNuke.Framework
{
    public abstract partial class ServiceLocator<TContract, TSelf> where TSelf : new()
    {
        private static TContract _instance;

        public static TContract Instance
        {
            get
            {
                if (_instance == null)
                {
                    var self = new TSelf();
                    var locator = (object)self as ServiceLocator<TContract, TSelf>;
                    _instance = locator != null ? locator.GetFactory()() : (TContract)(object)self;
                }
                return _instance;
            }
        }

        protected abstract Func<TContract> GetFactory();
    }
}
