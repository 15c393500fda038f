// Stand-in for the Anthem callback library: marks a control method that client script may call back.
using System;

namespace DotNetNuke.Professional.Anthem
{
    [AttributeUsage(AttributeTargets.Method)]
    public partial class MethodAttribute : Attribute
    {
    }
}
