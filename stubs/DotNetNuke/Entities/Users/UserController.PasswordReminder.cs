// Stand-in for the platform's UserController (part 012's members): a user's password for a reminder.
namespace DotNetNuke.Entities.Users
{
    public partial class UserController
    {
        /// <summary>
        /// The stand-in keeps passwords only as hashes, so a password asked for is a new one: it is
        /// generated, saved for the user, and returned.
        /// </summary>
        public static string GetPassword(ref UserInfo user, string passwordAnswer)
        {
            string password = GeneratePassword();
            ChangePassword(user, null, password);
            return password;
        }
    }
}
