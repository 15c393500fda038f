// Stand-in for the platform's MessageType: the kinds of system mail sent to a user.
namespace DotNetNuke.Services.Mail
{
    public enum MessageType
    {
        PasswordReminder,
        ProfileUpdated,
        UserRegistrationAdmin,
        UserRegistrationPrivate,
        UserRegistrationPublic,
        UserRegistrationVerified,
        UserUpdatedOwnPassword
    }
}
