// Stands in for the sign-in service NorbeRel checks users against: the accepted users are the
// "Users" configuration section ("user name": "password").
using Microsoft.Extensions.Configuration;

namespace NorbeRel
{
    public class UserRepositoryDummy(IConfiguration configuration) : IUserRepository
    {
        public bool Authenticate(string userName, string password) =>
            userName != "" && configuration.GetSection("Users")[userName] is string pwd && pwd == password;
    }
}
