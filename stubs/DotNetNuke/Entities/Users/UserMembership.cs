// Stand-in for the platform's UserMembership: the membership data of a user.
using System;

namespace DotNetNuke.Entities.Users
{
    [Serializable]
    public partial class UserMembership
    {
        public UserMembership()
        {
            Approved = true;
            Password = "";
        }

        public bool Approved { get; set; }
        public bool IsOnLine { get; set; }
        public string Password { get; set; }
        public DateTime CreatedDate { get; set; }
        public DateTime LastLoginDate { get; set; }
    }
}
