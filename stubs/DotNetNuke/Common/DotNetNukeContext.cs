// Stand-in for the platform's DotNetNukeContext: the running application, that of the edition whose assembly is in bin.
using System;

namespace DotNetNuke.Common
{
    public partial class DotNetNukeContext
    {
        private const string ProfessionalApplication = "DotNetNuke.Professional.Application.ProApplication, DotNetNuke.Professional.LicenseActivation";
        private static DotNetNukeContext current;

        protected DotNetNukeContext(global::DotNetNuke.Application.Application application)
        {
            Application = application;
        }

        public static DotNetNukeContext Current
        {
            get
            {
                if (current == null)
                {
                    Type type = Type.GetType(ProfessionalApplication, false);
                    current = new DotNetNukeContext(type == null
                        ? new global::DotNetNuke.Application.Application()
                        : (global::DotNetNuke.Application.Application)Activator.CreateInstance(type));
                }
                return current;
            }
            set { current = value; }
        }

        public global::DotNetNuke.Application.Application Application { get; private set; }
    }
}
