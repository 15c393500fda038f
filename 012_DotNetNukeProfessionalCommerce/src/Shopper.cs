using DotNetNuke.Entities.Users;

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// The person shopping: the platform user behind the cart, or an anonymous visitor (no account).
    /// </summary>
    public class Shopper
    {
        public Shopper(UserInfo account)
        {
            Account = account ?? new UserInfo();
            if (account == null)
            {
                Account.UserID = -1;
            }
        }

        public UserInfo Account { get; private set; }

        public int UserId
        {
            get { return Account.UserID; }
        }

        public string FirstName
        {
            get { return Account.FirstName; }
        }

        public string LastName
        {
            get { return Account.LastName; }
        }
    }
}
