// Stand-in for the Renlarex host: the name of an application token (ApplicationToken.Abf.Name = "Abf").
namespace Renlarex.OfficeLine.Engine
{
    public static class ApplicationTokenExtensions
    {
        extension(ApplicationToken token)
        {
            public string Name => token.ToString();
        }
    }
}
