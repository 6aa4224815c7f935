// Stand-in for the Renlarex host: the ticket of a signed-in user that carries an access token (Renlarex.Core.Security.TokenAuthenticationTicket).
namespace Renlarex.Core.Security
{
    public class TokenAuthenticationTicket
    {
        public TokenAuthenticationTicket(string userName, string token)
        {
            UserName = userName;
            Token = token;
        }

        public string UserName { get; }
        public string Token { get; }
    }
}
