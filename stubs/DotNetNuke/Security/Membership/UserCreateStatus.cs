// Stand-in for the platform's UserCreateStatus: the outcome of creating a user.
namespace DotNetNuke.Security.Membership
{
    public enum UserCreateStatus
    {
        AddUser = 0,
        UsernameAlreadyExists = 1,
        UserAlreadyRegistered = 2,
        DuplicateEmail = 3,
        DuplicateUserName = 4,
        InvalidPassword = 5,
        InvalidUserName = 6,
        InvalidEmail = 7,
        ProviderError = 8,
        Success = 9,
        UnexpectedError = 10
    }
}
