namespace NorbeRel
{
    /// <summary>The users the service accepts.</summary>
    public interface IUserRepository
    {
        bool Authenticate(string userName, string password);
    }
}
