// Stand-in for the platform's host page, part 020's member: registers this web server as the application starts.
using System;
using DotNetNuke.Entities.Host;
using DotNetNuke.Services.Exceptions;

namespace DotNetNuke.Framework
{
    public partial class DefaultPage
    {
        static DefaultPage()
        {
            try
            {
                ServerController.UpdateServerActivity(ServerController.GetCurrentServer(""));
            }
            catch (Exception exc)
            {
                Exceptions.LogException(exc);
            }
        }
    }
}
